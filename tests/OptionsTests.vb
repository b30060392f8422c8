''' <summary>
''' Tests the SetupOptions window opened from the main menu's chat-options item, and the BugReport
''' window. Saving writes profile fields to the server as USER|SETINFO lines and waits for the
''' server's success before closing, while the local settings land at once in the session or in
''' Main.Preferences. Blank nicknames and blank bug reports are refused before anything is written,
''' and a bug report made while signed off is not sent.
''' </summary>
Public Class OptionsTests
    Inherits WindowTestBase

    Private Function OpenChatOptions() As SetupOptions
        ' Relies on opening the window to record it in WindowPointers.SetupOptions, which is where
        ' it is read back.
        Part(Of ToolStripMenuItem)(Main, "ChatOptionsToolStripMenuItem").PerformClick()
        Return WindowPointers.SetupOptions
    End Function

    <Fact>
    Public Sub SaveSendsTheProfileAndTheServersSuccessClosesTheWindow()
        SignIn()
        ' The member's own GETINFO reply fills the session's CityStateInfo, and the options window
        ' prefills its city box from that.
        Server.Send("USER|GETINFO|1,alice|CITYSTATE|Reno, NV")
        WaitUntil(Function() Main.CurrentSession.CityStateInfo = "Reno, NV", "the member's own profile")
        Dim options As SetupOptions = OpenChatOptions()
        Assert.Equal("Reno, NV", Part(Of TextBox)(options, "cityStateBox").Text)

        Part(Of TextBox)(options, "interestsBox").Text = "Retro games"
        ' Saving writes one SETINFO line per profile field, but the window stays open until the
        ' server's SETINFO|SUCCESS arrives.
        Click(options, "saveButton")

        Server.WaitForLine("USER|SETINFO|0|CITYSTATE|Reno, NV")
        Server.WaitForLine("USER|SETINFO|0|INTERESTS|Retro games")
        Assert.True(options.Visible)
        Server.Send("USER|SETINFO|SUCCESS")
        WaitUntil(Function() options.IsDisposed, "the options window to close")
    End Sub

    <Fact>
    Public Sub UntickingInstantMessagesMakesGoToInstantMessageRefuse()
        SignIn()
        Dim options As SetupOptions = OpenChatOptions()
        ' These two boxes are local settings: they reach the session on save with no server reply
        ' needed.
        Part(Of CheckBox)(options, "allowInstantMessagesCheckBox").Checked = False
        Part(Of CheckBox)(options, "largeChatWindowCheckBox").Checked = True
        Click(options, "saveButton")

        Assert.False(Main.CurrentSession.AllowInstantMessages)
        Assert.True(Main.CurrentSession.UseLargeChatWindow)
        Assert.Contains("disabled", AnswerDialog(Sub() Part(Of ToolStripMenuItem)(Main, "InstantMessageToolStripMenuItem").PerformClick()))
    End Sub

    <Fact>
    Public Sub ChangeSendsTheNicknameAndIgnoresABlankOne()
        SignIn()
        Dim options As SetupOptions = OpenChatOptions()
        Dim nickname As TextBox = Part(Of TextBox)(options, "nicknameBox")

        ' A whitespace nickname is clicked first; the Single check below proves only the second
        ' one was sent.
        nickname.Text = " "
        Click(options, "changeNicknameButton")
        nickname.Text = "Ally"
        Click(options, "changeNicknameButton")

        Server.WaitForLine("USER|NICK|0|0|Ally")
        Assert.Single(Server.Lines, Function(line) line.StartsWith("USER|NICK|"))
    End Sub

    <Fact>
    Public Sub TheServerSettingsShowOnlyWhenExposedAndAreSavedToThePreferences()
        SignIn()
        ' With the variable set to "0" the server settings group is hidden; the window is disposed
        ' so the next open is a new window read after the variable changes.
        Environment.SetEnvironmentVariable("PRODIGY_ENABLE_SERVER_SETTINGS", "0")
        Assert.False(Part(Of GroupBox)(OpenChatOptions(), "serverGroup").Visible)
        WindowPointers.SetupOptions.Dispose()

        Environment.SetEnvironmentVariable("PRODIGY_ENABLE_SERVER_SETTINGS", "1")
        Try
            Dim options As SetupOptions = OpenChatOptions()
            Assert.True(Part(Of GroupBox)(options, "serverGroup").Visible)
            Part(Of TextBox)(options, "serverPortBox").Text = "7999"
            Part(Of CheckBox)(options, "useTlsCheckBox").Checked = True
            Click(options, "saveButton")

            ' Server settings are written to Main.Preferences on save.
            Assert.Equal(7999, Main.Preferences.ProductionServerPort)
            Assert.True(Main.Preferences.UseTlsForProductionServer)
        Finally
            ' Cleared in Finally so later tests do not inherit the exposed server settings.
            Environment.SetEnvironmentVariable("PRODIGY_ENABLE_SERVER_SETTINGS", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub BugReportSendsItsLineAndRefusesABlankOne()
        SignIn()
        Dim report As New BugReport(Main, Main.CurrentSession, "The buddy list")
        report.Show()
        Part(Of TextBox)(report, "descriptionBox").Text = " "
        Assert.Contains("describe", AnswerDialog(Sub() Click(report, "sendButton")))

        ' A newline in the description is turned into a single space in the line sent below.
        Part(Of TextBox)(report, "descriptionBox").Text = "The buddy list" & Environment.NewLine & "jumps"
        Click(report, "sendButton")

        ' Bug reports travel as USER|ALERT lines tagged BUG, and sending hides the window.
        Server.WaitForLine("USER|ALERT|0|BUG|The buddy list jumps")
        Assert.False(report.Visible)
    End Sub

    <Fact>
    Public Sub OfflineABugReportIsNotSent()
        ' No SignIn here, so the client is offline; sending must show a dialog mentioning offline
        ' and write nothing to the server.
        Dim report As New BugReport(Main, Main.CurrentSession, "It crashed")
        report.Show()

        Assert.Contains("offline", AnswerDialog(Sub() Click(report, "sendButton")))
        Assert.Empty(Server.Lines)
    End Sub
End Class
