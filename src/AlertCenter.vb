''' <summary>
''' Sends a chat alert about the current room to the service's moderators. MainWindow shows the
''' acknowledgement when USER|ALERT|SUCCESS|CHAT arrives.
''' </summary>
Partial Public Class AlertCenter

    ''' <summary>
    ''' MainWindow sends the alert, reports whether the service is connected and tracks which window
    ''' was last active.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    ''' <summary>
    ''' The session supplies the name of the current chat room, which is put in front of the alert
    ''' text.
    ''' </summary>
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeAlertCenter()
    End Sub

    ''' <summary>
    ''' Builds the dialog in code. Layout is suspended so that the controls, the theme and the form
    ''' size are applied in one pass.
    ''' </summary>
    Private Sub InitializeAlertCenter()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(380, 220)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "PRODSTAR® Chat Alert"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        promptLabel.Location = New Point(12, 10)
        promptLabel.Size = New Size(356, 32)
        promptLabel.Text = "Describe what is happening in this room. Your alert goes to the service's moderators."
        alertTextBox.Location = New Point(12, 46)
        alertTextBox.Size = New Size(356, 120)
        alertTextBox.Multiline = True
        alertTextBox.ScrollBars = ScrollBars.Vertical

        sendButton.Location = New Point(160, 180)
        sendButton.Size = New Size(100, 28)
        sendButton.Text = "Send Alert"
        AddHandler sendButton.Click, AddressOf SendButton_Click
        cancelButtonControl.Location = New Point(268, 180)
        cancelButtonControl.Size = New Size(100, 28)
        cancelButtonControl.Text = "Cancel"
        ' Cancel only closes the form, so nothing is sent and the typed text is lost with the
        ' form.
        AddHandler cancelButtonControl.Click, Sub() Me.Close()

        Me.Controls.AddRange(New Control() {promptLabel, alertTextBox, sendButton, cancelButtonControl})
        ' Setting CancelButton makes Escape take the same path as the Cancel button.
        Me.CancelButton = cancelButtonControl
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Line breaks would be dropped by the connector, so they are sent as spaces.
        Dim alertText As String = alertTextBox.Text.Replace(Environment.NewLine, " ").Trim()
        ' Only Environment.NewLine is replaced, so a lone line feed stays in the text. Trim then
        ' strips the outer whitespace, so text made only of spaces or line breaks counts as empty.
        If alertText.Length = 0 Then
            MessageBox.Show(Me, "Please describe the problem before sending the alert.", "Prodigy Service - Chat Alert", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' When either check fails, the dialog stays open with its text, so the member can retry
        ' without retyping.
        If Not TheMainWindow.IsServerConnected Then
            MessageBox.Show(Me, "The chat alert cannot be sent while the service is offline.", "Prodigy Service - Chat Alert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The header is fixed and the room name comes before the text. For example, room "Lobby"
        ' and text "spam" go out as "USER|ALERT|0|CHAT|Lobby: spam".
        TheMainWindow.DoSendToServer("USER|ALERT|0|CHAT|" & CurrentSession.CurrentChatRoom & ": " & alertText)
        alertTextBox.Clear()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Tells MainWindow that this dialog is now the active window.
    ''' </summary>
    Private Sub AlertCenter_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub
End Class
