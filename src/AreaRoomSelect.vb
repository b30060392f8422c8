''' <summary>
''' The area and room list. Areas come from Session.ChatAreaCache; choosing an area shows its
''' cached rooms of the chosen type and asks the server for a fresh AREALIST.
''' </summary>
Partial Public Class AreaRoomSelect

    ''' <summary>
    ''' MainWindow receives the AREALIST, JOIN and CREATE requests and tracks window activity.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession

    ''' <summary>
    ''' The constructor fills the area list from the cache at once, so the areas show before any
    ''' server reply.
    ''' </summary>
    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeAreaRoomSelect()
        UpdateAreaListFromSession()
    End Sub

    Private Sub InitializeAreaRoomSelect()
        Me.SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(420, 330)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "PRODSTAR® Chat - Select a Room"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        areaLabel.Location = New Point(10, 10)
        areaLabel.Size = New Size(150, 18)
        areaLabel.Text = "Areas:"
        areaListBox.Location = New Point(10, 30)
        areaListBox.Size = New Size(150, 250)
        areaListBox.IntegralHeight = False
        AddHandler areaListBox.SelectedIndexChanged, AddressOf AreaListBox_SelectedIndexChanged

        roomTypeLabel.Location = New Point(170, 10)
        roomTypeLabel.Size = New Size(70, 18)
        roomTypeLabel.Text = "Rooms:"
        ' The items follow the order of ChatRoom.RoomType, so the index is the type.
        roomTypeBox.DropDownStyle = ComboBoxStyle.DropDownList
        roomTypeBox.Location = New Point(240, 6)
        roomTypeBox.Size = New Size(170, 21)
        roomTypeBox.Items.AddRange(New Object() {"Prodigy", "Member", "Auditorium", "Private"})
        ' The default is chosen before the handler is attached, so this first selection does not
        ' run RoomTypeBox_SelectedIndexChanged.
        roomTypeBox.SelectedIndex = 0
        AddHandler roomTypeBox.SelectedIndexChanged, AddressOf RoomTypeBox_SelectedIndexChanged

        roomListBox.Location = New Point(170, 30)
        roomListBox.Size = New Size(240, 250)
        roomListBox.IntegralHeight = False
        ' Each item stays a ChatRoom object and only its name is displayed, so JoinButton_Click
        ' can cast the selection back to ChatRoom.
        roomListBox.DisplayMember = "ChatRoomName"
        AddHandler roomListBox.DoubleClick, AddressOf JoinButton_Click

        joinButton.Location = New Point(10, 292)
        joinButton.Size = New Size(120, 28)
        joinButton.Text = "Join"
        createButton.Location = New Point(140, 292)
        createButton.Size = New Size(140, 28)
        createButton.Text = "Create Room..."
        closeButton.Location = New Point(290, 292)
        closeButton.Size = New Size(120, 28)
        closeButton.Text = "Close"
        AddHandler joinButton.Click, AddressOf JoinButton_Click
        AddHandler createButton.Click, AddressOf CreateButton_Click
        AddHandler closeButton.Click, Sub() Me.Close()

        Me.Controls.AddRange(New Control() {areaLabel, areaListBox, roomTypeLabel, roomTypeBox, roomListBox, joinButton, createButton, closeButton})
        ' Enter acts as Join, as double-clicking a room does.
        Me.AcceptButton = joinButton
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.ResumeLayout(False)
    End Sub

    Public ReadOnly Property SelectedRoomType As ChatRoom.RoomType
        Get
            ' SelectedIndex is -1 when nothing is chosen. Math.Max turns that into 0, the first
            ' RoomType value.
            Return CType(Math.Max(0, roomTypeBox.SelectedIndex), ChatRoom.RoomType)
        End Get
    End Property

    Private ReadOnly Property SelectedAreaName As String
        Get
            ' Returns an empty string rather than Nothing, so callers can test Length without a
            ' null check.
            Return If(TryCast(areaListBox.SelectedItem, String), String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Lists the cached areas again, keeping the chosen area selected when it is still there.
    ''' </summary>
    Public Sub UpdateAreaListFromSession()
        ' The name is read before the list is cleared, because Clear drops the selection.
        Dim selectedArea As String = SelectedAreaName
        areaListBox.BeginUpdate()
        areaListBox.Items.Clear()
        For Each areaName In CurrentSession.ChatAreaCache.Keys
            areaListBox.Items.Add(areaName)
            ' The match ignores case. Setting SelectedIndex raises SelectedIndexChanged, which
            ' refills the rooms and sends another AREALIST request for that area.
            If areaName.Equals(selectedArea, StringComparison.CurrentCultureIgnoreCase) Then
                areaListBox.SelectedIndex = areaListBox.Items.Count - 1
            End If
        Next
        areaListBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' Shows the cached rooms of one type. A reply for an area other than the chosen one leaves
    ''' the list as it is.
    ''' </summary>
    Public Sub PopulateRoomsForArea(ByVal areaName As String, ByVal roomType As ChatRoom.RoomType)
        ' With no area chosen, SelectedAreaName is empty and cannot match a real area. For
        ' example, a reply for "Sports" while "News" is chosen exits here.
        If Not SelectedAreaName.Equals(areaName, StringComparison.CurrentCultureIgnoreCase) Then Exit Sub

        roomListBox.BeginUpdate()
        roomListBox.Items.Clear()
        Dim area As ChatArea = Nothing
        ' An area that is missing from the cache leaves the room list empty.
        If CurrentSession.ChatAreaCache.TryGetValue(areaName, area) Then
            ' Only rooms of the chosen type are listed. For example, the second entry, "Member",
            ' shows only MemberRoom entries.
            For Each room In area.RoomsInArea.Where(Function(candidate) candidate.ChatRoomType = roomType)
                roomListBox.Items.Add(room)
            Next
        End If
        roomListBox.EndUpdate()
    End Sub

    Private Sub AreaListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Also returns when the list was emptied or nothing is chosen.
        If SelectedAreaName.Length = 0 Then Exit Sub

        ' The cached rooms are shown straight away. The request only asks the server for a fresh
        ' list and does not update this window itself.
        PopulateRoomsForArea(SelectedAreaName, SelectedRoomType)
        TheMainWindow.DoSendToServer("CHAT|AREALIST|0|0|" & SelectedAreaName)
    End Sub

    Private Sub RoomTypeBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        PopulateRoomsForArea(SelectedAreaName, SelectedRoomType)
    End Sub

    Private Sub JoinButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim room As ChatRoom = TryCast(roomListBox.SelectedItem, ChatRoom)
        ' Joining needs both a chosen room and a chosen area.
        If room Is Nothing OrElse SelectedAreaName.Length = 0 Then Exit Sub

        ' "0" stands for no password; a room with the ENTRY flag asks for one first.
        Dim entryPassword As String = "0"
        If room.HasEntryPassword Then
            ' Cancelling InputBox returns an empty string, so a cancel or a blank entry ends here
            ' and sends no JOIN.
            entryPassword = InputBox("Enter the ENTRY password for " & room.ChatRoomName & ".", "Prodigy Service - CHAT").Trim()
            If entryPassword.Length = 0 Then Exit Sub
        End If

        ' For example, area "News" and room "Talk" with no password give "CHAT|JOIN|News|Talk|0".
        TheMainWindow.DoSendToServer(String.Join("|", {"CHAT", "JOIN", SelectedAreaName, room.ChatRoomName, entryPassword}))
    End Sub

    Private Sub CreateButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If SelectedAreaName.Length = 0 Then Exit Sub

        Dim roomName As String = InputBox("Enter a name for the new room in " & SelectedAreaName & ".", "Prodigy Service - Create Room").Trim()
        If roomName.Length = 0 Then Exit Sub

        ' Only the Private type creates a PRIVATE room. Prodigy, Member and Auditorium all send
        ' MEMBER.
        Dim roomKind As String = If(SelectedRoomType = ChatRoom.RoomType.PrivateRoom, "PRIVATE", "MEMBER")
        ' For example, area "News" with type Private and name "Den" gives
        ' "CHAT|CREATE|News|PRIVATE|Den".
        TheMainWindow.DoSendToServer(String.Join("|", {"CHAT", "CREATE", SelectedAreaName, roomKind, roomName}))
    End Sub

    Private Sub AreaRoomSelect_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        TheMainWindow.TrackWindowActivity(Me)
    End Sub
End Class
