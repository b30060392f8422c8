''' <summary>
''' The bug report dialog that About opens. It sends USER|ALERT|0|BUG|text; MainWindow shows the
''' acknowledgement.
''' </summary>
Partial Public Class BugReport

    ''' <summary>
    ''' MainWindow sends the report and reports whether the service is connected.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    ''' <summary>
    ''' The text that About passes in fills the box, and Nothing leaves it empty.
    ''' </summary>
    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession, ByVal reportText As String)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeBugReport()
        descriptionBox.Text = If(reportText, String.Empty)
    End Sub

    Private Sub InitializeBugReport()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(420, 260)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "PRODSTAR® Report a Bug"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        promptLabel.Location = New Point(12, 10)
        promptLabel.Size = New Size(396, 32)
        promptLabel.Text = "Describe the problem and what you were doing when it happened."
        descriptionBox.Location = New Point(12, 46)
        descriptionBox.Size = New Size(396, 160)
        descriptionBox.Multiline = True
        descriptionBox.ScrollBars = ScrollBars.Vertical

        sendButton.Location = New Point(200, 220)
        sendButton.Size = New Size(100, 28)
        sendButton.Text = "Send"
        AddHandler sendButton.Click, AddressOf SendButton_Click
        cancelButtonControl.Location = New Point(308, 220)
        cancelButtonControl.Size = New Size(100, 28)
        cancelButtonControl.Text = "Cancel"
        ' No Click handler is attached. When the dialog is shown with ShowDialog, this
        ' DialogResult ends it and returns Cancel to the caller.
        cancelButtonControl.DialogResult = DialogResult.Cancel

        Me.Controls.AddRange(New Control() {promptLabel, descriptionBox, sendButton, cancelButtonControl})
        ' Escape takes the same path as Cancel.
        Me.CancelButton = cancelButtonControl
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Line breaks would be dropped by the connector, so they are sent as spaces.
        Dim reportText As String = descriptionBox.Text.Replace(Environment.NewLine, " ").Trim()
        ' Text made only of spaces or line breaks is trimmed to nothing and rejected here. A lone
        ' line feed survives the replace above.
        If reportText.Length = 0 Then
            MessageBox.Show(Me, "Please describe the problem before sending the report.", "Prodigy Service - Report a Bug", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' When either check fails, the dialog stays open with its text intact.
        If Not TheMainWindow.IsServerConnected Then
            MessageBox.Show(Me, "The bug report cannot be sent while the service is offline.", "Prodigy Service - Report a Bug", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' For example, "Crash on join" goes out as "USER|ALERT|0|BUG|Crash on join".
        TheMainWindow.DoSendToServer("USER|ALERT|0|BUG|" & reportText)
        ' The dialog is reused by About, so the next report starts blank.
        descriptionBox.Clear()
        ' An OK result lets a caller using ShowDialog tell a sent report from a cancelled one.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
