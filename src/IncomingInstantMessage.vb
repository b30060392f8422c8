''' <summary>
''' The alert MainWindow shows when an instant message arrives while the IM center is hidden. It
''' lists the members whose messages are unread; reading one opens the IM center on it.
''' </summary>
Partial Public Class IncomingInstantMessage

    ''' <summary>
    ''' MainWindow supplies the preferences, the IM center and activity tracking; the session is
    ''' used only to play the alert sound.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeIncomingInstantMessage()
    End Sub

    Private Sub InitializeIncomingInstantMessage()
        Me.SuspendLayout()

        ' Scaling is off so the fixed pixel coordinates below stay exactly as written on any
        ' display.
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(240, 170)
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "PRODSTAR® Instant Message"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        Dim workingArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The alert sits in the bottom-right corner of the primary working area with a 10-pixel
        ' margin. Me.Width and Me.Height are the outer size, frame included. For example, with the
        ' working area's right edge at 1920 and a form 256 pixels wide, x = 1920 - 256 - 10 =
        ' 1654. The position is worked out once, here, when the form is built.
        Me.Location = New Point(workingArea.Right - Me.Width - 10, workingArea.Bottom - Me.Height - 10)

        promptLabel.Location = New Point(8, 8)
        promptLabel.Size = New Size(224, 18)
        promptLabel.Text = "You have new instant messages from:"
        senderListBox.Location = New Point(8, 28)
        senderListBox.Size = New Size(224, 96)
        ' Without this, the list box would shrink to a whole number of rows and not keep its
        ' 96-pixel height.
        senderListBox.IntegralHeight = False
        ' Double-clicking and the Read button share one handler. A double-click with nothing
        ' selected ends at that handler's empty-name check.
        AddHandler senderListBox.DoubleClick, AddressOf ReadButton_Click
        readButton.Location = New Point(132, 132)
        readButton.Size = New Size(100, 28)
        readButton.Text = "Read"
        AddHandler readButton.Click, AddressOf ReadButton_Click

        Me.Controls.AddRange(New Control() {promptLabel, senderListBox, readButton})
        Me.AcceptButton = readButton
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' A null or blank name is ignored. The newest sender is always selected, so Read opens that
    ''' sender. The sound plays on every accepted call, even when the sender is already listed.
    ''' </summary>
    Public Sub UpdateIncomingMessages(ByVal sender As String)
        Dim senderName As String = If(sender, String.Empty).Trim()
        If senderName.Length = 0 Then Exit Sub

        ' FindStringExact ignores case, so a sender is listed once however the name is written.
        Dim index As Integer = senderListBox.FindStringExact(senderName)
        ' Items.Add returns the new item's index, so the selection below works for new and
        ' existing senders alike.
        If index < 0 Then index = senderListBox.Items.Add(senderName)
        senderListBox.SelectedIndex = index

        ' The preference is read on each message, so a change saved in the options window applies
        ' to the next alert.
        If TheMainWindow.Preferences.PlayInstantMessageAlertSound Then
            SoundHelper.PlayNamedSound(CurrentSession, "imalert")
        End If
    End Sub

    Private Sub ReadButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Items are only ever strings added by UpdateIncomingMessages; with no selection the
        ' result is empty and nothing happens.
        Dim senderName As String = If(TryCast(senderListBox.SelectedItem, String), String.Empty)
        If senderName.Length = 0 Then Exit Sub

        ' The sender is removed before the IM center opens, so the list keeps only unread senders.
        senderListBox.Items.Remove(senderName)
        Me.Hide()
        TheMainWindow.OpenInstantMessageCenter(senderName)
    End Sub

    Private Sub IncomingInstantMessage_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub

    Private Sub IncomingInstantMessage_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' MainWindow reuses this window, so a user close only hides it.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not TheMainWindow.IsShuttingDown Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
End Class
