''' <summary>
''' Tests the instant-message flow after sign-on: an incoming IMSG|FROM line, when the IM center is
''' hidden, raises the IncomingInstantMessage alert and is stored in a per-member conversation;
''' reading it opens the IMCenter on that conversation. Sending from the center writes an IMSG|SEND
''' line and echoes it under the member's own id, and session settings or server failures surface as
''' dialogs.
''' </summary>
Public Class InstantMessageTests
    Inherits WindowTestBase

    <Fact>
    Public Sub AnImToAHiddenCenterShowsTheAlertAndReadingItOpensTheConversation()
        SignIn()
        Server.Send("IMSG|FROM|bob|0|are you there?")
        WaitUntil(Function() WindowPointers.IncomingInstantMessage IsNot Nothing AndAlso WindowPointers.IncomingInstantMessage.Visible, "the IM alert")

        Dim alert As IncomingInstantMessage = WindowPointers.IncomingInstantMessage
        Assert.Equal({"bob"}, Part(Of ListBox)(alert, "senderListBox").Items.Cast(Of String)())
        ' The message goes to the alert and to the stored conversation only; the center stays
        ' hidden until the member chooses to read it.
        Assert.False(WindowPointers.IMCenter.Visible)
        ' The conversation is looked up as "BOB", so the lookup ignores case, and each stored line
        ' is "sender: text" followed by a newline.
        Assert.Equal("bob: are you there?" & Environment.NewLine, Main.GetConversationPointer("BOB").ConversationText)

        ' Reading hides the alert, shows the center and selects the sender's conversation.
        Click(alert, "readButton")

        Assert.False(alert.Visible)
        Assert.True(WindowPointers.IMCenter.Visible)
        Assert.Equal("bob", Part(Of ListBox)(WindowPointers.IMCenter, "conversationListBox").SelectedItem)
        Assert.Contains("are you there?", Part(Of TextBox)(WindowPointers.IMCenter, "conversationTextBox").Text)
    End Sub

    <Fact>
    Public Sub SendPutsTheImOnTheWireAndAddsItToTheConversation()
        SignIn()
        Main.OpenInstantMessageCenter("bob")
        Dim center As IMCenter = WindowPointers.IMCenter
        ' Opening the center for a member fills the recipient box with that name.
        Assert.Equal("bob", Part(Of TextBox)(center, "sendToBox").Text)

        Part(Of TextBox)(center, "messageEntryBox").Text = "lunch?"
        Click(center, "sendButton")

        Server.WaitForLine("IMSG|SEND|bob|0|lunch?")
        ' The sender's own lines are echoed under the signed-in id, alice.
        Assert.Contains("alice: lunch?", Part(Of TextBox)(center, "conversationTextBox").Text)
        Part(Of TextBox)(center, "sendToBox").Text = " "
        ' A blank recipient is refused with a dialog asking for a member.
        Assert.Contains("member", AnswerDialog(Sub() Click(center, "sendButton")))
    End Sub

    <Fact>
    Public Sub AnIncomingImLeavesTheTypedRecipientAlone()
        SignIn()
        Main.OpenInstantMessageCenter("bob")
        Dim center As IMCenter = WindowPointers.IMCenter
        Part(Of TextBox)(center, "sendToBox").Text = "carol"

        ' Bob's incoming IM must not replace the recipient the member typed; the send below has to
        ' go to carol.
        Server.Send("IMSG|FROM|bob|0|still there?")
        WaitUntil(Function() Part(Of TextBox)(center, "conversationTextBox").Text.Contains("still there?"), "bob's IM")
        Part(Of TextBox)(center, "messageEntryBox").Text = "meant for carol"
        Click(center, "sendButton")

        Server.WaitForLine("IMSG|SEND|carol|0|meant for carol")
    End Sub

    <Fact>
    Public Sub ImsDisabledInTheSessionOpenNothing()
        SignIn()
        Main.CurrentSession.AllowInstantMessages = False

        ' With instant messages turned off, opening the center only shows a dialog and no IMCenter
        ' is ever created.
        Assert.Contains("disabled", AnswerDialog(Sub() Main.OpenInstantMessageCenter("bob")))
        Assert.Null(WindowPointers.IMCenter)
    End Sub

    <Fact>
    Public Sub AnImFailureIsShown()
        SignIn()

        ' An IMSG|FAIL line is shown to the member as a dialog carrying the server's reason text.
        Assert.Contains("bob is not signed on", AnswerDialog(Sub() Server.Send("IMSG|FAIL|0|0|bob is not signed on")))
    End Sub
End Class
