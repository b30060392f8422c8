''' <summary>
''' Drives a ChatWindow end to end against the inherited TestChatServer: each test signs on, has the
''' server send a CHAT|JOIN|SUCCESS line to open the window, then feeds pipe-separated server lines
''' or clicks buttons and checks the member list, the transcript or the lines the client writes
''' back. Members and Transcript read the private memberListBox and transcriptBox through Part, so
''' the checks see exactly what the member sees. Server lines arrive on a socket rather than in the
''' test's own call, so each check after a Send first uses WaitUntil, which pumps the WinForms
''' queue, to wait for the last expected effect before asserting the rest.
''' </summary>
Public Class ChatWindowTests
    Inherits WindowTestBase

    Private Function Members(chat As ChatWindow) As String()
        ' Copies the items into an array so Assert.Equal checks both their order and their
        ' content.
        Return Part(Of ListBox)(chat, "memberListBox").Items.Cast(Of String)().ToArray()
    End Function

    Private Function Transcript(chat As ChatWindow) As String
        Return Part(Of TextBox)(chat, "transcriptBox").Text
    End Function

    <Fact>
    Public Sub AJoinOpensTheRoomAndItsLinesFillTheMemberListAndTranscript()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        Assert.Contains("Lobby / Anything", chat.Text)

        ' Traced expectations: NAMES sets the list to alice and bob, ENTER appends carol, and
        ' LEAVE naming "Bob" still removes bob, so the final list is alice then carol; the "{s
        ' ding}" cue in carol's line is cut out, which leaves two spaces in "hello  all".
        Server.Send("CHAT|NAMES|0|0|alice,bob", "CHAT|ENTER|carol|0|carol has entered the room.", "CHAT|LEAVE|Bob|0|bob has left the room.",
                    "CHAT|FROM|carol|0|hello {s ding} all", "CHAT|NOTICE|0|0|Quiet hours start soon")
        ' The NOTICE is the last line of the batch, so once it shows in the transcript the test
        ' treats the earlier lines as handled.
        WaitUntil(Function() Transcript(chat).Contains("Quiet hours"), "the notice")

        Assert.Equal({"alice", "carol"}, Members(chat))
        ' ENTER lines are written to the transcript under the "SYSTEM Greeter: " prefix rather
        ' than under the entering member's name.
        Assert.Contains("SYSTEM Greeter: carol has entered the room.", Transcript(chat))
        Assert.Contains("carol: hello  all", Transcript(chat))
        Assert.DoesNotContain("{s", Transcript(chat))
    End Sub

    <Fact>
    Public Sub SendPutsTheLineOnTheWireAndABlankLineSendsNothing()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        Dim entry As TextBox = Part(Of TextBox)(chat, "messageEntryBox")

        ' A whitespace-only message is clicked first; the Single check below proves it wrote no
        ' SEND line, while the second click must write exactly one.
        entry.Text = "   "
        Click(chat, "sendButton")
        entry.Text = "hi there"
        Click(chat, "sendButton")

        Server.WaitForLine("CHAT|SEND|0|0|hi there")
        Assert.Single(Server.Lines, Function(line) line.StartsWith("CHAT|SEND|"))
        ' After a send the entry box is emptied.
        Assert.Equal(String.Empty, entry.Text)
    End Sub

    <Fact>
    Public Sub ATextRoomAsksForItsPasswordAndReportsTheAnswer()
        SignIn()
        ' The room record marks a TEXT password but leaves the entry-password field empty, so
        ' joining asks only for the text password.
        Server.Send("CHAT|AREALIST|0|Community|1,Quiet Corner,PRODIGY,,TEXT,0,2,SYSTEM")
        WaitUntil(Function() Main.CurrentSession.ChatAreaCache("Community").RoomsInArea.Count = 1, "the Community rooms")

        ' The JOIN success for that room opens an input box; AnswerDialog types "speak" into it
        ' and the client forwards it as a CHAT|TEXTAUTH line.
        AnswerDialog(Sub() Server.Send("CHAT|JOIN|SUCCESS|Community|Quiet Corner"), "speak")
        Server.WaitForLine("CHAT|TEXTAUTH|0|0|speak")
        Server.Send("CHAT|TEXTAUTH|SUCCESS")

        ' The window is reached through WindowPointers because this test joined without JoinRoom
        ' and holds no reference to it.
        WaitUntil(Function() Transcript(WindowPointers.ChatWindow).Contains("was accepted"), "the TEXT password result")
    End Sub

    <Fact>
    Public Sub KickIsShownOnlyToModeratorsAndItsResultReachesTheTranscript()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        Dim kick As Button = Part(Of Button)(chat, "kickButton")
        Assert.False(kick.Visible)

        ' The USER|SETTINGS line for the signed-in member is what makes the kick button appear;
        ' NAMES goes in the same batch so a single WaitUntil covers both.
        Server.Send("USER|SETTINGS|alice|5|1", "CHAT|NAMES|0|0|alice,bob")
        WaitUntil(Function() kick.Visible AndAlso Members(chat).Length = 2, "the moderator controls")
        Part(Of ListBox)(chat, "memberListBox").SelectedItem = "bob"
        Click(chat, "kickButton")
        Server.WaitForLine("CHAT|MOD|0|KICK|bob")
        ' Carol was never kicked; the FAIL reply is still reported, so results are written from
        ' the server's line, not matched to a pending request.
        Server.Send("CHAT|MOD|SUCCESS|KICK|bob", "CHAT|MOD|FAIL|KICK|carol")

        WaitUntil(Function() Transcript(chat).Contains("KICK of carol failed."), "the moderation results")
        Assert.Contains("KICK of bob succeeded.", Transcript(chat))
    End Sub

    <Fact>
    Public Sub InfoAsksForTheMemberAndTheRepliesFillTheLabels()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        Server.Send("CHAT|NAMES|0|0|alice,bob")
        WaitUntil(Function() Members(chat).Length = 2, "the member list")
        Part(Of ListBox)(chat, "memberListBox").SelectedItem = "bob"

        Click(chat, "infoButton")
        Server.WaitForLine("USER|GETINFO|0|0|bob")
        ' Replies carry "id,name", then the field, then its value; lblMemberId must show the id
        ' part, b0b, not the name.
        Server.Send("USER|GETINFO|b0b,bob|CITYSTATE|Austin, TX", "USER|GETINFO|b0b,bob|INTERESTS|BBS doors", "USER|GETINFO|c4,carol|CITYSTATE|Elsewhere")

        Dim info As MemberInformation = WindowPointers.MemberInformation
        WaitUntil(Function() Part(Of Label)(info, "lbInterests").Text = "BBS doors", "the member's interests")
        Assert.Equal("Austin, TX", Part(Of Label)(info, "lblCityState").Text)
        Assert.Equal("b0b", Part(Of Label)(info, "lblMemberId").Text)
    End Sub

    <Fact>
    Public Sub AlertCenterSendsTheRoomAndTextAndRefusesABlankAlert()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        Click(chat, "alertButton")
        Dim alerts As AlertCenter = WindowPointers.AlertCenter

        ' Sending with an empty alert text opens a dialog that asks the member to describe the
        ' problem, and the Single check below proves no alert line was written for it.
        Assert.Contains("describe", AnswerDialog(Sub() Click(alerts, "sendButton")))
        Part(Of TextBox)(alerts, "alertTextBox").Text = "someone is flooding"
        Click(alerts, "sendButton")

        ' The alert is tagged CHAT and its text is prefixed with the current room name.
        Server.WaitForLine("USER|ALERT|0|CHAT|Anything: someone is flooding")
        Assert.Single(Server.Lines, Function(line) line.StartsWith("USER|ALERT|"))
    End Sub

    <Fact>
    Public Sub TheLayoutFollowsTheSessionAndTheMiniWindowReturnsWhereItWasMoved()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")
        ' The window is moved before the layout changes so the test can check that switching back
        ' to the small layout keeps this position.
        chat.Location = New Point(40, 60)

        Main.CurrentSession.UseLargeChatWindow = True
        chat.PrepareWindowForDisplay()
        ' The large layout gives a 760 by 520 client area, the small one 480 by 340.
        Assert.Equal(New Size(760, 520), chat.ClientSize)

        Main.CurrentSession.UseLargeChatWindow = False
        chat.PrepareWindowForDisplay()
        Assert.Equal(New Size(480, 340), chat.ClientSize)
        Assert.Equal(New Point(40, 60), chat.Location)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowLeavesTheRoom()
        Dim chat As ChatWindow = JoinRoom("Lobby", "Anything")

        chat.Close()

        ' Closing the window writes the CHAT|LEAVE line with all three trailing fields set to 0.
        Server.WaitForLine("CHAT|LEAVE|0|0|0")
    End Sub
End Class
