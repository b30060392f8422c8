''' <summary>
''' The chat room window. MainWindow creates it on the first JOIN SUCCESS and feeds it the room's
''' CHAT lines; what the member types goes out through MainWindow.DoSendToServer.
''' </summary>
Partial Public Class ChatWindow

    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession
    ''' <summary>
    ''' PrepareWindowForDisplay picks one of these two client sizes. The mini size is also the size
    ''' the window starts with.
    ''' </summary>
    Private ReadOnly LargeLayoutSize As New Size(760, 520)
    Private ReadOnly MiniLayoutSize As New Size(480, 340)
    ''' <summary>
    ''' These hold the last area and room passed to ApplyJoinedRoom, so a rejoin of the same room
    ''' can be told from a move to another room. Both are Nothing until the first join.
    ''' </summary>
    Private joinedArea As String
    Private joinedRoom As String
    ''' <summary>
    ''' This is true while PrepareWindowForDisplay sizes and moves the form, so ChatWindow_Move
    ''' ignores those moves.
    ''' </summary>
    Private isPreparingLayout As Boolean

    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeChatWindow()
        ' The Kick button follows the administrator flag from the start. The method is public so
        ' that callers can refresh it when the flag changes.
        RefreshAdminVisibility()
    End Sub

    Private Sub InitializeChatWindow()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = MiniLayoutSize
        Me.MinimumSize = New Size(400, 300)
        ' The position is set by PrepareWindowForDisplay, not by Windows.
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "PRODSTAR® Chat"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        ' The controls are anchored, so the large and mini layouts differ only in size and place.
        transcriptBox.Location = New Point(8, 8)
        transcriptBox.Size = New Size(344, 284)
        transcriptBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        transcriptBox.Multiline = True
        transcriptBox.ReadOnly = True
        transcriptBox.ScrollBars = ScrollBars.Vertical
        transcriptBox.BackColor = Color.White

        memberListBox.Location = New Point(360, 8)
        memberListBox.Size = New Size(112, 164)
        memberListBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        memberListBox.IntegralHeight = False

        ' The side buttons are stacked 29 pixels apart at 176, 205, 234 and 263. Each is 26 high,
        ' so the last one ends at 289, above the entry row at 302.
        Dim buttonTop As Integer = 176
        For Each sideButton In {infoButton, imButton, alertButton, kickButton}
            sideButton.Location = New Point(360, buttonTop)
            sideButton.Size = New Size(112, 26)
            ' The buttons keep to the bottom right with the Send row, while the member list above
            ' them stretches with the window.
            sideButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            buttonTop += 29
        Next
        infoButton.Text = "Info"
        imButton.Text = "IM"
        alertButton.Text = "Alert"
        kickButton.Text = "Kick"
        AddHandler infoButton.Click, AddressOf InfoButton_Click
        ' With no member selected, the IM center is opened with an empty name.
        AddHandler imButton.Click, Sub() TheMainWindow.OpenInstantMessageCenter(SelectedMemberName)
        AddHandler alertButton.Click, AddressOf AlertButton_Click
        AddHandler kickButton.Click, AddressOf KickButton_Click

        messageEntryBox.Location = New Point(8, 304)
        messageEntryBox.Size = New Size(344, 26)
        messageEntryBox.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        sendButton.Location = New Point(360, 302)
        sendButton.Size = New Size(112, 28)
        sendButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        sendButton.Text = "Send"
        AddHandler sendButton.Click, AddressOf SendButton_Click

        Me.Controls.AddRange(New Control() {transcriptBox, memberListBox, infoButton, imButton, alertButton, kickButton, messageEntryBox, sendButton})
        ' Enter sends the typed line.
        Me.AcceptButton = sendButton
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Private ReadOnly Property SelectedMemberName As String
        Get
            Return If(TryCast(memberListBox.SelectedItem, String), String.Empty)
        End Get
    End Property

    Private Sub AppendTranscriptLine(ByVal line As String)
        transcriptBox.AppendText(line & Environment.NewLine)
    End Sub

    Public Sub ApplyJoinedRoom(ByVal area As String, ByVal room As String)
        ' Both names are compared without regard to case. On the first join the stored values are
        ' Nothing, so roomChanged is True.
        Dim roomChanged As Boolean = Not (String.Equals(area, joinedArea, StringComparison.CurrentCultureIgnoreCase) AndAlso
                                          String.Equals(room, joinedRoom, StringComparison.CurrentCultureIgnoreCase))
        joinedArea = area
        joinedRoom = room
        Me.Text = "PRODSTAR® Chat - " & area & " / " & room
        ' NAMES follows the JOIN reply and fills the list.
        memberListBox.Items.Clear()

        ' The transcript is kept when the same room is rejoined or when the setting is off.
        If roomChanged AndAlso CurrentSession.ClearChatOnRoomChange Then
            transcriptBox.Clear()
        End If

        Dim joinedChatArea As ChatArea = Nothing
        ' The prompt appears only when the cached area lists this room with the TEXT flag, so a
        ' room missing from the cache never asks.
        If CurrentSession.ChatAreaCache.TryGetValue(area, joinedChatArea) AndAlso
           joinedChatArea.RoomsInArea.Any(Function(candidate) candidate.HasTextPassword AndAlso candidate.ChatRoomName.Equals(room, StringComparison.CurrentCultureIgnoreCase)) Then
            ' Cancelling or entering nothing sends no TEXTAUTH, and the member stays in the room.
            Dim textPassword As String = InputBox("This room needs a TEXT password before you can chat in it.", "Prodigy Service - CHAT").Trim()
            If textPassword.Length > 0 Then
                TheMainWindow.DoSendToServer("CHAT|TEXTAUTH|0|0|" & textPassword)
            End If
        End If
    End Sub

    Public Sub HandleTextPasswordResult(ByVal accepted As Boolean)
        If accepted Then
            AppendTranscriptLine("*** Your TEXT password was accepted. You may now chat in this room.")
        Else
            AppendTranscriptLine("*** Your TEXT password was not accepted. You can read but not chat in this room.")
        End If
    End Sub

    Public Sub ReplaceRoomMembers(ByVal encodedMembers As String)
        memberListBox.BeginUpdate()
        memberListBox.Items.Clear()
        ' The names are split on commas, then trimmed and de-duplicated by AddRoomMember. For
        ' example, "Ann, Bob,,ann" lists Ann and Bob, because FindStringExact ignores case.
        For Each memberName In If(encodedMembers, String.Empty).Split(","c)
            AddRoomMember(memberName)
        Next
        memberListBox.EndUpdate()
    End Sub

    Public Sub AddRoomMember(ByVal memberName As String)
        Dim name As String = If(memberName, String.Empty).Trim()
        ' Blank names and names already listed, in any case, are skipped.
        If name.Length = 0 OrElse memberListBox.FindStringExact(name) >= 0 Then Exit Sub

        memberListBox.Items.Add(name)
    End Sub

    Public Sub RemoveRoomMember(ByVal memberName As String)
        ' FindStringExact ignores case, as the server's names do.
        Dim index As Integer = memberListBox.FindStringExact(If(memberName, String.Empty).Trim())
        ' A name that is not listed gives -1, and nothing is removed.
        If index >= 0 Then
            memberListBox.Items.RemoveAt(index)
        End If
    End Sub

    Public Sub ReceiveChatMessage(ByVal sender As String, ByVal text As String)
        ' A cue such as "{s ding}" is taken out of the line and played instead of shown.
        Dim message As String = text
        Dim soundCue As String = SoundHelper.ExtractInlineSoundCue(message)
        ' An empty cue means the line had none, so no sound plays.
        If soundCue.Length > 0 Then
            SoundHelper.PlayNamedSound(CurrentSession, soundCue)
        End If

        AppendTranscriptLine(sender & ": " & message)
        ' A blank line after each message spaces the transcript when the member asks for it.
        If CurrentSession.DoublespaceChatText Then
            AppendTranscriptLine(String.Empty)
        End If
    End Sub

    Public Sub ShowRoomNotice(ByVal text As String)
        ' Blank lines before and after set the notice apart from chat lines.
        AppendTranscriptLine(String.Empty)
        AppendTranscriptLine("*** NOTICE: " & text)
        AppendTranscriptLine(String.Empty)
    End Sub

    Public Sub RefreshAdminVisibility()
        kickButton.Visible = CurrentSession.AdministratorFlagOn
    End Sub

    Public Sub HandleModerationResult(ByVal succeeded As Boolean, ByVal action As String, ByVal target As String)
        ' For example, a successful kick of Bob reads "*** Moderator KICK of Bob succeeded." if
        ' the action passed in is KICK.
        AppendTranscriptLine("*** Moderator " & action & " of " & target & If(succeeded, " succeeded.", " failed."))
    End Sub

    Public Sub OpenRoom(ByVal area As String, ByVal room As String)
        ' This uses the same JOIN format as the room list, with "0" meaning no password.
        TheMainWindow.DoSendToServer(String.Join("|", {"CHAT", "JOIN", area, room, "0"}))
    End Sub

    Public Sub PrepareWindowForDisplay()
        isPreparingLayout = True
        ' The window goes on the screen under the mouse pointer.
        Dim workingArea As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea

        If CurrentSession.UseLargeChatWindow Then
            Me.ClientSize = LargeLayoutSize
            ' The outer size is centred in the working area. Math.Max keeps the left and top edges
            ' inside when the window is larger than the area.
            Me.Location = New Point(workingArea.Left + Math.Max(0, (workingArea.Width - Me.Width) \ 2),
                                    workingArea.Top + Math.Max(0, (workingArea.Height - Me.Height) \ 2))
        Else
            Me.ClientSize = MiniLayoutSize
            If CurrentSession.MiniChatHasRememberedLocation Then
                ' A mini position the member chose earlier wins over the default corner.
                Me.Location = CurrentSession.MiniChatRememberedLocation
            Else
                ' By default the mini window sits 10 pixels in from the right edge and the top of
                ' the working area.
                Me.Location = New Point(workingArea.Right - Me.Width - 10, workingArea.Top + 10)
            End If
        End If

        ' Later Move events count as the member's own moves again.
        isPreparingLayout = False
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A line of only whitespace is not sent. Any other line is sent untrimmed.
        If String.IsNullOrWhiteSpace(messageEntryBox.Text) Then Exit Sub

        ' The line shows up in the transcript when the server relays it back as FROM.
        TheMainWindow.DoSendToServer("CHAT|SEND|0|0|" & messageEntryBox.Text)
        messageEntryBox.Clear()
    End Sub

    Private Sub InfoButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If SelectedMemberName.Length = 0 Then Exit Sub

        ' Any open information window is closed first, so only one is shown, always for the member
        ' selected now.
        If WindowPointers.MemberInformation IsNot Nothing AndAlso Not WindowPointers.MemberInformation.IsDisposed Then
            WindowPointers.MemberInformation.Close()
        End If

        WindowPointers.MemberInformation = New MemberInformation(TheMainWindow, CurrentSession, SelectedMemberName)
        WindowPointers.MemberInformation.Show(Me)
    End Sub

    Private Sub AlertButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' One alert dialog is reused while it is alive. A new one is made only after the old one
        ' is disposed.
        If WindowPointers.AlertCenter Is Nothing OrElse WindowPointers.AlertCenter.IsDisposed Then
            WindowPointers.AlertCenter = New AlertCenter(TheMainWindow, CurrentSession)
        End If

        If Not WindowPointers.AlertCenter.Visible Then
            WindowPointers.AlertCenter.Show(Me)
        End If
        WindowPointers.AlertCenter.BringToFront()
    End Sub

    Private Sub KickButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If SelectedMemberName.Length = 0 Then Exit Sub

        ' For example, selecting Bob sends "CHAT|MOD|0|KICK|Bob".
        TheMainWindow.DoSendToServer("CHAT|MOD|0|KICK|" & SelectedMemberName)
    End Sub

    Private Sub ChatWindow_Move(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Move
        ' Only the mini layout's moves by the member are remembered.
        If isPreparingLayout OrElse Not Me.Visible OrElse CurrentSession.UseLargeChatWindow Then Exit Sub

        ' The position is kept in the session, so a new chat window can reuse it.
        CurrentSession.MiniChatRememberedLocation = Me.Location
        CurrentSession.MiniChatHasRememberedLocation = True
    End Sub

    Private Sub ChatWindow_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub

    Private Sub ChatWindow_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Each close of this window tells the server the member left the room.
        TheMainWindow.DoSendToServer("CHAT|LEAVE|0|0|0")
    End Sub
End Class
