''' <summary>
''' The screen shown after sign-in. It greets the member and offers the jump room or the room list.
''' The JOIN reply from the server opens the chat window through MainWindow.
''' </summary>
Partial Public Class ChatLaunch

    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeChatLaunch()
    End Sub

    Private Sub InitializeChatLaunch()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(640, 420)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "PRODSTAR® Chat"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        greetingLabel.Location = New Point(24, 24)
        greetingLabel.Size = New Size(592, 28)
        greetingLabel.Font = New Font("Microsoft Sans Serif", 12.0!, FontStyle.Bold)

        jumpButton.Location = New Point(24, 72)
        jumpButton.Size = New Size(280, 32)
        jumpButton.UseVisualStyleBackColor = True
        AddHandler jumpButton.Click, AddressOf JumpButton_Click

        pickRoomButton.Location = New Point(24, 116)
        pickRoomButton.Size = New Size(280, 32)
        pickRoomButton.Text = "Pick a Chat Room..."
        pickRoomButton.UseVisualStyleBackColor = True
        AddHandler pickRoomButton.Click, AddressOf PickRoomButton_Click

        Me.Controls.Add(greetingLabel)
        Me.Controls.Add(jumpButton)
        Me.Controls.Add(pickRoomButton)
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The nickname and jump room can change after construction (SETTINGS, IAM, a new sign-in),
    ''' so the captions are read from the session whenever the screen is shown.
    ''' </summary>
    Private Sub RefreshGreeting()
        greetingLabel.Text = "Welcome to PRODSTAR® Chat, " & CurrentSession.CurrentNickName & "!"
        jumpButton.Text = "Go to " & CurrentSession.JumpArea & " / " & CurrentSession.JumpRoom
    End Sub

    Private Sub JumpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        TheMainWindow.DoSendToServer(String.Join("|", {"CHAT", "JOIN", CurrentSession.JumpArea, CurrentSession.JumpRoom, "0"}))
    End Sub

    Private Sub PickRoomButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If WindowPointers.AreaSelect Is Nothing OrElse WindowPointers.AreaSelect.IsDisposed Then
            WindowPointers.AreaSelect = New AreaRoomSelect(TheMainWindow, CurrentSession)
        End If

        If Not WindowPointers.AreaSelect.Visible Then
            WindowPointers.AreaSelect.Show(Me)
        End If
        WindowPointers.AreaSelect.BringToFront()
    End Sub

    Private Sub ChatLaunch_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then RefreshGreeting()
    End Sub

    Private Sub ChatLaunch_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        RefreshGreeting()
        TheMainWindow.TrackWindowActivity(Me)
    End Sub

    Private Sub ChatLaunch_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A user close only hides the screen, as with the other windows MainWindow reuses. An
        ' application exit or the main window's shutdown closes it for real.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not TheMainWindow.IsShuttingDown Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
End Class
