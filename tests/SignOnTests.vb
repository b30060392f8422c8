''' <summary>
''' Tests sign-on and sign-off through the main window: the SignOn dialog shown at start, the five
''' menu items locked until authentication, the USER|LOGIN exchange with the TestChatServer and its
''' failure path, logoff, and auto sign-on on the next start from saved preferences. The last test
''' paints the preview window's navigation-bar button into a bitmap to check where its arrow is
''' drawn.
''' </summary>
Public Class SignOnTests
    Inherits WindowTestBase

    Private ReadOnly Property LockableMenus As ToolStripMenuItem()
        Get
            ' These five items are expected disabled while signed off and enabled once
            ' authenticated.
            Return {"InstantMessageToolStripMenuItem", "ChatToolStripMenuItem", "WebToolStripMenuItem", "LogoffToolStripMenuItem", "ChatOptionsToolStripMenuItem"}.
                Select(Function(name) Part(Of ToolStripMenuItem)(Main, name)).ToArray()
        End Get
    End Property

    <Fact>
    Public Sub MainWindowOpensWithTheSignOnDialogAndLockedMenus()
        Assert.Equal("PRODSTAR® Network - SIGN ON", Main.Text)
        Assert.True(WindowPointers.SignOn.Visible)
        Assert.All(LockableMenus, Sub(item) Assert.False(item.Enabled))
    End Sub

    <Fact>
    Public Sub SigningOnThroughTheDialogUnlocksTheMenusAndShowsChatLaunch()
        SignIn()

        Assert.True(Main.IsAuthenticated)
        Assert.All(LockableMenus, Sub(item) Assert.True(item.Enabled))
        ' After a successful sign-on the main window hides, the chat launch screen shows and the
        ' client asks for the area list and its own member info.
        Assert.False(Main.Visible)
        Assert.Contains("CHAT|LISTOFAREAS|0|0|0", Server.Lines)
        Server.WaitForLine("USER|GETINFO|0|0|alice")
    End Sub

    <Fact>
    Public Sub AnEmptyMemberIdIsRefusedWithoutConnecting()
        ' Only a password is filled in, so the click is refused with a dialog and no connection is
        ' opened.
        Part(Of TextBox)(WindowPointers.SignOn, "passwordBox").Text = "secret"

        Dim dialog As String = AnswerDialog(Sub() Click(WindowPointers.SignOn, "signOnButton"))

        Assert.Contains("member ID", dialog)
        Assert.False(Main.IsServerConnected)
        Assert.True(WindowPointers.SignOn.Visible)
    End Sub

    <Fact>
    Public Sub ALoginFailureShowsTheReasonAndBringsTheDialogBack()
        Part(Of TextBox)(WindowPointers.SignOn, "userIdBox").Text = "alice"
        Part(Of TextBox)(WindowPointers.SignOn, "passwordBox").Text = "wrong"
        Click(WindowPointers.SignOn, "signOnButton")
        ' The login line carries the id, then the password, then 0.
        Server.WaitForLine("USER|LOGIN|alice|wrong|0")

        ' A FAIL reply shows a "not accepted" dialog and the sign-on dialog returns, still
        ' unauthenticated.
        Dim dialog As String = AnswerDialog(Sub() Server.Send("USER|LOGIN|FAIL|0|INVALID"))

        Assert.Contains("not accepted", dialog)
        WaitUntil(Function() WindowPointers.SignOn.Visible, "the sign-on dialog")
        Assert.False(Main.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub LogoffLocksTheMenusAndBringsTheSignOnDialogBack()
        SignIn()

        ' Logoff disconnects, locks the menus again, hides the chat launch screen and shows the
        ' sign-on dialog.
        Part(Of ToolStripMenuItem)(Main, "LogoffToolStripMenuItem").PerformClick()

        Assert.False(Main.IsAuthenticated)
        Assert.False(Main.IsServerConnected)
        Assert.All(LockableMenus, Sub(item) Assert.False(item.Enabled))
        Assert.True(WindowPointers.SignOn.Visible)
        Assert.False(WindowPointers.ChatLaunch.Visible)
    End Sub

    <Fact>
    Public Sub TheAutoSignOnBoxMakesTheNextStartSignOnByItself()
        ' Ticking the box before signing in saves the credentials to the preferences folder set up
        ' for this test.
        Part(Of CheckBox)(WindowPointers.SignOn, "autoLogOnCheckBox").Checked = True
        SignIn()
        Dim loginLines As Integer = Server.Lines.Count(Function(line) line.StartsWith("USER|LOGIN|"))

        ' The pointer is cleared so the Null check below shows the new window signed on by itself
        ' without opening the dialog; the login lines are counted because the same line was
        ' already sent once.
        WindowPointers.SignOn = Nothing
        Dim nextStart As New MainWindow()
        nextStart.Show()

        WaitUntil(Function() Server.Lines.Count(Function(line) line = "USER|LOGIN|alice|secret|0") > loginLines, "a second sign-on")
        Assert.Null(WindowPointers.SignOn)
    End Sub

    <Fact>
    Public Sub ThePreviewWindowHoldsTheNavigationBar()
        Using preview As New Win95Preview()
            Dim bar As BottomNavBar = preview.Controls.OfType(Of BottomNavBar)().Single()
            Assert.Contains("Preview", preview.Text)

            ' The forward button has no caption: the bar draws its arrow, pointing right, over the face.
            Dim forward As Button = bar.Controls.OfType(Of Button)().Single(Function(button) button.Text = "")
            Using face As New Bitmap(forward.Width, forward.Height), canvas As Graphics = Graphics.FromImage(face)
                ' OnPaint is protected, so it is invoked by reflection to draw the button onto the
                ' bitmap.
                forward.GetType().GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                    Invoke(forward, {New PaintEventArgs(canvas, forward.ClientRectangle)})
                Dim midY As Integer = forward.Height \ 2
                ' Three rows above the middle, x 11 must stay background gray while x 17 must be
                ' drawn over, which depends on the button's size and the arrow's shape.
                Assert.Equal(Color.LightGray.ToArgb(), face.GetPixel(11, midY - 3).ToArgb())
                Assert.NotEqual(Color.LightGray.ToArgb(), face.GetPixel(17, midY - 3).ToArgb())
            End Using
        End Using
    End Sub
End Class
