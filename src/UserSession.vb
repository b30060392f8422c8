''' <summary>
''' Holds one signed-in user's state: identity, current and target area and room, profile and
''' display preferences, plus in-memory caches of chat areas, instant-message conversations, buddies
''' and known members. The constructor seeds members, buddies and two default areas, and each seed
''' method returns early once its collection has content, so a repeat call changes nothing.
''' Screen-name lookups trim their input and compare case-insensitively in the current culture,
''' through the dictionaries' comparers or explicit comparisons on the buddy list. Server text fills
''' the area cache in two steps: UpdateAreaListCache adds area names, then UpdateChatRoomsInArea
''' replaces one area's room list.
''' </summary>
Public Class UserSession

    ' -- User Info
    Public Property UserID As String = ""
    Public Property CurrentNickName As String = "Guest"
    Public Property TrueNickName As String = "Guest"

    ' -- Launch Info 
    Public Property JumpArea As String = "Lobby"
    Public Property JumpRoom As String = "Anything"

    ' -- Area/Room Info
    Public Property CurrentArea As String = "Lobby"
    Public Property CurrentChatRoom As String = "Anything"

    ' -- Chat Member Profile Info
    Public Property CityStateInfo As String = ""
    Public Property InterestsInfo As String = ""
    Public Property AllowInstantMessages As Boolean = True 'True is default setting for new members
    Public Property NotifyRoomEntry As Boolean = True 'True is default setting for new customers
    Public Property NotifyRoomDeparture As Boolean = True 'True is default setting for new customers
    Public Property DisplayMyID As Boolean = False 'False is default setting for new customers
    Public Property AllowSounds As Boolean = True
    Public Property SoundVoice As String = "Female"

    ' -- Setup Info
    Public Property DoublespaceChatText As Boolean = False
    Public Property ClearChatOnRoomChange As Boolean = False
    Public Property LogChat As Boolean = False
    Public Property ClientHidden As Boolean = False
    Public Property AdministratorFlagOn As Boolean = False 'Exactly as described, helpful when making custom commands to quickly trigger admin mode after reconnect
    Public Property AccessLevel As Integer = 0

    ' -- Launch Window Behavior
    Public Property ShowLaunchOnStartup As Boolean = True
    Public Property LaunchPanelVisible As Boolean = True

    Public Property UseEnhancedChatControls As Boolean = False
    Public Property UseLargeChatWindow As Boolean = False

    ' -- Buddy List behavior
    Public Property BuddyListAdditionalLift As Integer = 48
    Public Property BuddyListRememberedLocation As Point = Point.Empty
    Public Property BuddyListHasRememberedLocation As Boolean = False

    Public Property MiniChatRememberedLocation As Point = Point.Empty
    Public Property MiniChatHasRememberedLocation As Boolean = False

    '---Collections that need to be readonly, not replaceable---
    Private ReadOnly mRoomExcludeList As New List(Of String)
    Private ReadOnly mGlobalExcludeList As New List(Of String)

    ''' <summary>
    ''' Keys are case-insensitive, so "lobby" and "Lobby" address the same area.
    ''' </summary>
    Private ReadOnly mChatAreaCache As New Dictionary(Of String, ChatArea)(StringComparer.CurrentCultureIgnoreCase)

    Private ReadOnly mInstantMessages As New Dictionary(Of String, InstantMessageConversation)(StringComparer.CurrentCultureIgnoreCase)
    Private ReadOnly mBuddyList As New List(Of String)
    ''' <summary>
    ''' A key's presence is what MemberExists checks; its value is the online flag that
    ''' IsMemberOnline returns.
    ''' </summary>
    Private ReadOnly mKnownMembers As New Dictionary(Of String, Boolean)(StringComparer.CurrentCultureIgnoreCase)

    Public ReadOnly Property RoomExcludeList As List(Of String)
        Get
            Return mRoomExcludeList
        End Get
    End Property

    Public ReadOnly Property GlobalExcludeList As List(Of String)
        Get
            Return mGlobalExcludeList
        End Get
    End Property

    Public ReadOnly Property ChatAreaCache As Dictionary(Of String, ChatArea)
        Get
            Return mChatAreaCache
        End Get
    End Property

    Public ReadOnly Property InstantMessages As Dictionary(Of String, InstantMessageConversation)
        Get
            Return mInstantMessages
        End Get
    End Property

    Public ReadOnly Property BuddyList As List(Of String)
        Get
            Return mBuddyList
        End Get
    End Property

    ''' <summary>
    ''' Typed as IReadOnlyDictionary, so outside code sees no add or set members; entries come from
    ''' SeedKnownMembers.
    ''' </summary>
    Public ReadOnly Property KnownMembers As IReadOnlyDictionary(Of String, Boolean)
        Get
            Return mKnownMembers
        End Get
    End Property

    '---Initialize Method---
    Public Sub New()

        'Seed Default Known Members & Buddy List:
        SeedKnownMembers()
        SeedDefaultBuddyList()
        SeedDefaultChatAreas()

    End Sub

    'Add Known Member to UserSession
    Public Sub SeedKnownMembers()
        ' Skips when anything is already present, so a second call leaves existing entries and
        ' their flags untouched.
        If mKnownMembers.Count > 0 Then Return

        ' True is reported as online by IsMemberOnline, False as offline.
        mKnownMembers("LobbyHost") = True
        mKnownMembers("RetroCoder") = True
        mKnownMembers("PixelPilot") = True
        mKnownMembers("NightShift") = False
        mKnownMembers("SysOp") = False
        mKnownMembers("Greeter") = True
        mKnownMembers("ChatterBox") = False
        mKnownMembers("Lady Maple") = True
        mKnownMembers("Watchtower") = True
        mKnownMembers("QuietRiver") = True
        mKnownMembers("ABCD12A") = True

    End Sub

    Public Sub SeedDefaultBuddyList()
        ' Same guard as the member seed; the seeded order is not alphabetical, so the first
        ' AddBuddy that inserts re-sorts the whole list.
        If mBuddyList.Count > 0 Then Return

        mBuddyList.AddRange(New List(Of String) From {
            "LobbyHost",
            "RetroCoder",
            "PixelPilot",
            "NightShift",
            "SysOp"
        })
    End Sub

    Public Function MemberExists(screenName As String) As Boolean
        ' Nothing becomes empty, so null and whitespace-only names both return False; " Bob "
        ' matches a stored "bob" through the dictionary's comparer.
        Dim query = If(screenName, String.Empty).Trim()
        If query.Length = 0 Then Return False
        Return mKnownMembers.ContainsKey(query)
    End Function

    Public Function IsMemberOnline(screenName As String) As Boolean
        Dim query = If(screenName, String.Empty).Trim()
        If query.Length = 0 Then Return False

        Dim online As Boolean = False
        ' Unknown names fall through to False, the same answer as a known member flagged offline,
        ' so callers can't tell the two apart here.
        If mKnownMembers.TryGetValue(query, online) Then
            Return online
        End If

        Return False
    End Function

    Public Sub AddBuddy(screenName As String)
        Dim query = If(screenName, String.Empty).Trim()
        If query.Length = 0 Then Return

        ' A linear case-insensitive scan keeps out names that differ only in case; the casing of
        ' the first add is the one kept.
        If Not mBuddyList.Any(Function(entry) entry.Equals(query, StringComparison.CurrentCultureIgnoreCase)) Then
            mBuddyList.Add(query)
            ' Sorting after each insert keeps the list in current-culture order whatever order
            ' names were added in.
            mBuddyList.Sort(StringComparer.CurrentCultureIgnoreCase)
        End If
    End Sub

    Public Function TryAddBuddy(screenName As String) As Boolean
        ' Only names in the known-member map can be added; it still returns True when the name was
        ' already a buddy, since AddBuddy then does nothing.
        If Not MemberExists(screenName) Then
            Return False
        End If

        AddBuddy(screenName)
        Return True
    End Function

    Public Sub RemoveBuddy(screenName As String)
        Dim query = If(screenName, String.Empty).Trim()
        If query.Length = 0 Then Return

        ' List.Remove uses default case-sensitive equality, so the stored entry is located
        ' case-insensitively first and that exact string is removed.
        Dim match = mBuddyList.FirstOrDefault(Function(entry) entry.Equals(query, StringComparison.CurrentCultureIgnoreCase))
        If match Is Nothing Then Return

        ' Removes just the first occurrence, which is the only one when entries came through
        ' AddBuddy.
        mBuddyList.Remove(match)
    End Sub

    Public Sub SeedDefaultChatAreas()

        'Default room for new members (Everything/Anything)
        If ChatAreaCache.Count > 0 Then Return

        ' Because of the guard above, any cached area, even one from UpdateAreaListCache,
        ' suppresses all defaults; each area exists before its rooms because every ChatRoom takes
        ' its parent area as first argument.
        Dim lobby = New ChatArea("Lobby", New List(Of ChatRoom))
        ' Arguments follow the order UpdateChatRoomsInArea uses: name, two flags, type, then its
        ' minAccess and capacity slots (here 3 and 25), then a final string field.
        lobby.RoomsInArea.Add(New ChatRoom(lobby, "Anything", False, False, ChatRoom.RoomType.ProdigyRoom, 3, 25, "SYSTEM"))
        lobby.RoomsInArea.Add(New ChatRoom(lobby, "Retro Computing", False, False, ChatRoom.RoomType.MemberRoom, 2, 25, "SYSTEM"))

        Dim community = New ChatArea("Community", New List(Of ChatRoom))
        community.RoomsInArea.Add(New ChatRoom(community, "Introductions", False, False, ChatRoom.RoomType.ProdigyRoom, 4, 25, "SYSTEM"))
        community.RoomsInArea.Add(New ChatRoom(community, "Night Owls", False, False, ChatRoom.RoomType.MemberRoom, 1, 25, "SYSTEM"))

        ' Dictionary.Add throws on an existing key, which cannot happen here since the cache was
        ' empty and the two names differ.
        ChatAreaCache.Add(lobby.ChatRoomArea, lobby)
        ChatAreaCache.Add(community.ChatRoomArea, community)
    End Sub

    Public Function GetOrCreateInstantMessageConversation(conversationWith As String) As InstantMessageConversation
        ' A blank or null name yields Nothing rather than a conversation, so callers must check
        ' the result.
        Dim key = If(conversationWith, String.Empty).Trim()
        If key.Length = 0 Then Return Nothing

        Dim convo As InstantMessageConversation = Nothing
        ' Lookup is case-insensitive: a later call with "BOB" returns the conversation first
        ' created for "Bob".
        If mInstantMessages.TryGetValue(key, convo) Then
            Return convo
        End If

        ' The trimmed key is passed for both constructor arguments.
        convo = New InstantMessageConversation(key, key)
        mInstantMessages(key) = convo
        Return convo
    End Function

    Public Sub UpdateAreaListCache(encodedAreaList As String)
        ' Null, empty or whitespace input leaves the cache unchanged.
        If String.IsNullOrWhiteSpace(encodedAreaList) Then Return

        ' Names are comma-separated, e.g. "Lobby, Sports,,Games": the empty piece is skipped,
        ' Lobby keeps its rooms, Sports and Games are added empty; areas absent from the list are
        ' never removed.
        For Each maybeArea In encodedAreaList.Split(","c)
            Dim areaName As String = maybeArea.Trim
            If areaName.Length = 0 Then Continue For

            If Not mChatAreaCache.ContainsKey(areaName) Then
                mChatAreaCache(areaName) = New ChatArea(areaName, New List(Of ChatRoom))
            End If

        Next

    End Sub

    'Updates a ChatArea's ChatRoom's cache: AREALIST
    Public Sub UpdateChatRoomsInArea(areaName As String, encodedChatRooms As String)

        ' areaName is used as given without trimming, unlike UpdateAreaListCache, so " Lobby"
        ' would be a separate key.
        If String.IsNullOrWhiteSpace(areaName) Then Return

        If Not mChatAreaCache.ContainsKey(areaName) Then
            mChatAreaCache(areaName) = New ChatArea(areaName, New List(Of ChatRoom))
        End If

        ' Unknown areas are created just above, so this lookup cannot fail.
        Dim area As ChatArea = mChatAreaCache(areaName)

        ' Clearing happens before the empty check, so a blank room list leaves the area with no
        ' rooms at all.
        area.RoomsInArea.Clear()

        'Populate Cache with new Information
        If String.IsNullOrWhiteSpace(encodedChatRooms) Then
            Return
        End If

        ' Records are separated by '#'; a trailing '#' is stripped first, and blank records are
        ' skipped anyway.
        For Each s In encodedChatRooms.TrimEnd("#"c).Split("#"c)
            If String.IsNullOrWhiteSpace(s) Then Continue For

            Dim parts = s.Split(","c)
            ' Records with fewer than eight comma fields are dropped; field 0 is never read and
            ' fields past 7 are ignored.
            If parts.Length < 8 Then Continue For

            ' The token is trimmed and upper-cased, so " member " maps to MemberRoom; any
            ' unrecognised token falls back to ProdigyRoom.
            Dim roomTypeToken = parts(2).Trim.ToUpperInvariant()
            Dim roomType As ChatRoom.RoomType

            Select Case roomTypeToken
                Case "MEMBER"
                    roomType = ChatRoom.RoomType.MemberRoom
                Case "AUDITORIUM"
                    roomType = ChatRoom.RoomType.AuditoriumRoom
                Case "PRIVATE"
                    roomType = ChatRoom.RoomType.PrivateRoom
                Case Else
                    roomType = ChatRoom.RoomType.ProdigyRoom
            End Select

            Dim minAccess As Integer = 0
            ' TryParse sets the out value to 0 on failure, so a non-numeric field gives 0 rather
            ' than an error.
            Integer.TryParse(parts(5), minAccess)

            Dim capacity As Integer = 0
            Integer.TryParse(parts(6), capacity)

            ' Record "x,Trivia,MEMBER,ENTRY,TEXT,2,30,SYSTEM" adds a MemberRoom named Trivia with
            ' both flags True and 2 and 30 in the access and capacity slots; fields 1 and 7 are
            ' not trimmed, and the ENTRY and TEXT checks ignore case.
            area.RoomsInArea.Add(New ChatRoom(area, parts(1), parts(3).Trim.Equals("ENTRY", StringComparison.CurrentCultureIgnoreCase), parts(4).Trim.Equals("TEXT", StringComparison.CurrentCultureIgnoreCase), roomType, minAccess, capacity, parts(7)))
        Next

    End Sub


End Class
