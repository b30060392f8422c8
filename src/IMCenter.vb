''' <summary>
''' The instant message center. Conversations live in the session, so this window only shows them;
''' MainWindow hands it incoming messages even while it is hidden.
''' </summary>
Partial Public Class IMCenter

    ''' <summary>
    ''' MainWindow looks up conversations, sends messages and tracks window activity.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeIMCenter()
        ' The list is filled at construction so that conversations already in the session show at
        ' once.
        RefreshConversationList()
    End Sub

    Private Sub InitializeIMCenter()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(460, 320)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        ' ShowNearBuddyListOrEdge sets the position each time the window is shown.
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "PRODSTAR® Instant Messages"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        conversationListBox.Location = New Point(8, 8)
        conversationListBox.Size = New Size(130, 270)
        conversationListBox.IntegralHeight = False
        AddHandler conversationListBox.SelectedIndexChanged, AddressOf ConversationListBox_SelectedIndexChanged

        conversationTextBox.Location = New Point(146, 8)
        conversationTextBox.Size = New Size(306, 206)
        conversationTextBox.Multiline = True
        conversationTextBox.ReadOnly = True
        conversationTextBox.ScrollBars = ScrollBars.Vertical
        conversationTextBox.BackColor = Color.White

        sendToLabel.Location = New Point(146, 223)
        sendToLabel.Size = New Size(56, 20)
        sendToLabel.Text = "Send to:"
        sendToBox.Location = New Point(204, 220)
        sendToBox.Size = New Size(248, 20)

        messageEntryBox.Location = New Point(146, 250)
        messageEntryBox.Size = New Size(226, 20)
        sendButton.Location = New Point(378, 248)
        sendButton.Size = New Size(74, 26)
        sendButton.Text = "Send"
        AddHandler sendButton.Click, AddressOf SendButton_Click

        Me.Controls.AddRange(New Control() {conversationListBox, conversationTextBox, sendToLabel, sendToBox, messageEntryBox, sendButton})
        Me.AcceptButton = sendButton
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Private ReadOnly Property SelectedConversationName As String
        Get
            Return If(TryCast(conversationListBox.SelectedItem, String), String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Lists the session's conversations again, keeping the selected one selected; "Send to" is
    ''' left alone, as only the member's own choice changes it.
    ''' </summary>
    Private Sub RefreshConversationList()
        Dim selectedName As String = SelectedConversationName
        ' The handler is detached while the list is rebuilt, so that Clear and the reselection do
        ' not overwrite Send to. The conversation is shown once at the end instead.
        RemoveHandler conversationListBox.SelectedIndexChanged, AddressOf ConversationListBox_SelectedIndexChanged
        conversationListBox.BeginUpdate()
        conversationListBox.Items.Clear()
        For Each conversationWith In CurrentSession.InstantMessages.Keys
            conversationListBox.Items.Add(conversationWith)
            If conversationWith.Equals(selectedName, StringComparison.CurrentCultureIgnoreCase) Then
                ' The previous choice is reselected by a case-insensitive match. A name that no
                ' longer exists leaves nothing selected.
                conversationListBox.SelectedIndex = conversationListBox.Items.Count - 1
            End If
        Next
        conversationListBox.EndUpdate()
        AddHandler conversationListBox.SelectedIndexChanged, AddressOf ConversationListBox_SelectedIndexChanged
        ShowSelectedConversation()
    End Sub

    Private Sub ShowSelectedConversation()
        ' When no conversation is found, the text box is emptied.
        Dim conversation As InstantMessageConversation = TheMainWindow.GetConversationPointer(SelectedConversationName)
        conversationTextBox.Text = If(conversation Is Nothing, String.Empty, conversation.ConversationText)
        ' Moving the caret to the end scrolls to the newest line.
        conversationTextBox.SelectionStart = conversationTextBox.TextLength
        conversationTextBox.ScrollToCaret()
    End Sub

    Public Sub ShowNearBuddyListOrEdge()
        RefreshConversationList()
        Dim buddyListWindow As BuddyList = WindowPointers.BuddyListWindow
        Dim workingArea As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea

        ' Beside the buddy list, on its left, when that window is showing; otherwise at the right
        ' edge of the screen.
        If buddyListWindow IsNot Nothing AndAlso Not buddyListWindow.IsDisposed AndAlso buddyListWindow.Visible Then
            workingArea = Screen.FromControl(buddyListWindow).WorkingArea
            ' The window goes left of the buddy list with an 8-pixel gap, top-aligned but raised
            ' to fit above the bottom edge. For example, with the list at Left 900 and Top 700, a
            ' 470 by 350 window and a bottom of 1040, the window lands at x 422 and y 690.
            Me.Location = New Point(Math.Max(workingArea.Left, buddyListWindow.Left - Me.Width - 8),
                                    Math.Max(workingArea.Top, Math.Min(buddyListWindow.Top, workingArea.Bottom - Me.Height)))
        Else
            ' Otherwise the window sits 10 pixels in from the right and bottom edges, and never
            ' above the top edge.
            Me.Location = New Point(workingArea.Right - Me.Width - 10, Math.Max(workingArea.Top, workingArea.Bottom - Me.Height - 10))
        End If

        If Not Me.Visible Then
            ' Showing it with MainWindow as owner keeps the window tied to the main window.
            Me.Show(TheMainWindow)
        End If
        Me.BringToFront()
        Me.Activate()
    End Sub

    Public Sub SetSendTo(ByVal memberName As String)
        sendToBox.Text = If(memberName, String.Empty).Trim()
    End Sub

    Public Sub SelectConversation(ByVal memberName As String)
        ' This creates a conversation for a name the session has not seen. When the session
        ' returns Nothing, the method stops.
        Dim conversation As InstantMessageConversation = CurrentSession.GetOrCreateInstantMessageConversation(memberName)
        If conversation Is Nothing Then Exit Sub

        RefreshConversationList()
        ' Selecting the stored ConversationWith raises the selection event, which fills Send to
        ' and shows that conversation.
        conversationListBox.SelectedItem = conversation.ConversationWith
    End Sub

    Public Sub ReceiveIncomingMessage(ByVal sender As String, ByVal text As String)
        Dim conversation As InstantMessageConversation = CurrentSession.GetOrCreateInstantMessageConversation(sender)
        If conversation Is Nothing Then Exit Sub

        ' The line is stored in the session, so it is kept while the window is hidden. The refresh
        ' redraws whichever conversation is selected, without switching to the sender.
        conversation.ConversationText &= sender & ": " & text & Environment.NewLine
        RefreshConversationList()
    End Sub

    Private Sub ConversationListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty selection leaves whatever the member typed in Send to.
        If SelectedConversationName.Length > 0 Then
            sendToBox.Text = SelectedConversationName
        End If
        ShowSelectedConversation()
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim recipient As String = sendToBox.Text.Trim()
        If recipient.Length = 0 Then
            MessageBox.Show(Me, "Please enter the member to send the message to.", "Prodigy Service - Instant Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim text As String = messageEntryBox.Text.Trim()
        ' An empty message is ignored without a prompt, unlike a missing recipient.
        If text.Length = 0 Then Exit Sub

        ' For example, "hi" to Bob goes out as "IMSG|SEND|Bob|0|hi".
        TheMainWindow.DoSendToServer(String.Join("|", {"IMSG", "SEND", recipient, "0", text}))
        Dim conversation As InstantMessageConversation = CurrentSession.GetOrCreateInstantMessageConversation(recipient)
        ' The member's own line is added locally under their nickname.
        conversation.ConversationText &= CurrentSession.CurrentNickName & ": " & text & Environment.NewLine
        messageEntryBox.Clear()
        ' This switches the view to the recipient's conversation, so the sent line shows.
        SelectConversation(recipient)
    End Sub

    Private Sub IMCenter_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub

    Private Sub IMCenter_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A user close only hides the window; the conversations stay in the session.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not TheMainWindow.IsShuttingDown Then
            ' Cancelling the close keeps the window and its state for MainWindow to show again.
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
End Class
