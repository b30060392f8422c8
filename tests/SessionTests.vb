''' <summary>
''' Tests UserSession and SoundHelper without any window or server: buddy-list rules, the chat area
''' and room caches built from pipe-field text, instant-message conversations looked up ignoring
''' case, and the removal of inline sound cues from message text.
''' </summary>
Public Class SessionTests

    <Fact>
    Public Sub BuddiesMustBeKnownMembersAndAreKeptOnceIgnoringCase()
        Dim session As New UserSession()

        ' A new session refuses an unknown name but accepts "lady maple", so additions are checked
        ' against a set of known members.
        Assert.False(session.TryAddBuddy("Stranger"))
        Assert.DoesNotContain("Stranger", session.BuddyList)

        ' Names are trimmed, and adding a case-only duplicate still returns True but keeps one
        ' entry; the list stays sorted ignoring case.
        Assert.True(session.TryAddBuddy("  lady maple "))
        Assert.True(session.TryAddBuddy("LADY MAPLE"))
        Assert.Single(session.BuddyList, Function(entry) entry.Equals("lady maple", StringComparison.OrdinalIgnoreCase))
        Assert.Equal(session.BuddyList.OrderBy(Function(entry) entry, StringComparer.CurrentCultureIgnoreCase), session.BuddyList)

        ' Removal also ignores case.
        session.RemoveBuddy("RETROCODER")
        Assert.DoesNotContain("RetroCoder", session.BuddyList)
    End Sub

    <Fact>
    Public Sub AreaListAddsOnlyNewAreasAndRoomListsReplaceAnAreasRooms()
        Dim session As New UserSession()
        Dim lobbyRooms As Integer = session.ChatAreaCache("Lobby").RoomsInArea.Count

        ' "lobby" matches the existing Lobby ignoring case and empty entries are skipped, so only
        ' Sports is added, after the existing keys, and Lobby's rooms are untouched.
        session.UpdateAreaListCache("lobby, Sports,,")
        Assert.Equal({"Lobby", "Community", "Sports"}, session.ChatAreaCache.Keys)
        Assert.Equal(lobbyRooms, session.ChatAreaCache("Lobby").RoomsInArea.Count)

        ' A short record is skipped, unknown types are Prodigy rooms, and a trailing '#' is dropped.
        session.UpdateChatRoomsInArea("Sports", "1,Stadium,AUDITORIUM,,,0,100,SYSTEM#2,Locker,private,ENTRY,TEXT,0,4,Sam#3,Broken,MEMBER#4,Odd,WHATEVER,,,x,y,SYSTEM#")
        ' Records are split on '#'; the lowercase "private" type is still recognised, and Odd is
        ' kept even though its numeric fields hold x and y.
        Dim rooms = session.ChatAreaCache("Sports").RoomsInArea
        Assert.Equal({"Stadium", "Locker", "Odd"}, rooms.Select(Function(room) room.ChatRoomName))
        Assert.Equal({"AuditoriumRoom", "PrivateRoom", "ProdigyRoom"}, rooms.Select(Function(room) room.ChatRoomType.ToString()))
        Assert.True(rooms(1).HasEntryPassword AndAlso rooms(1).HasTextPassword)
        Assert.False(rooms(0).HasEntryPassword OrElse rooms(0).HasTextPassword)

        ' An empty room list clears the area's rooms.
        session.UpdateChatRoomsInArea("Sports", "")
        Assert.Empty(session.ChatAreaCache("Sports").RoomsInArea)
    End Sub

    <Fact>
    Public Sub ConversationsAreSharedIgnoringCaseAndNeedAName()
        Dim session As New UserSession()

        ' The name is trimmed, the later lookup by "bob" returns this same object, and the
        ' conversation keeps its first casing, "Bob"; a blank name returns Nothing.
        Dim first = session.GetOrCreateInstantMessageConversation(" Bob ")
        first.ConversationText &= "Bob: hi"

        Assert.Same(first, session.GetOrCreateInstantMessageConversation("bob"))
        Assert.Equal("Bob", first.ConversationWith)
        Assert.Null(session.GetOrCreateInstantMessageConversation("  "))
    End Sub

    <Fact>
    Public Sub InlineSoundCuesAreTakenOutAndTheFirstIsReturned()
        ' The variable is changed by the call, so the message is passed by reference; every cue is
        ' removed, "{S" counts like "{s", only the first name is returned, and the trailing space
        ' is gone.
        Dim message As String = "hi {s ding} there {S boop}"
        Assert.Equal("ding", SoundHelper.ExtractInlineSoundCue(message))
        Assert.Equal("hi  there", message)

        ' A cue with no name is not a cue: an empty string is returned and the text is left as it
        ' was.
        Dim plain As String = "no cue {s } here"
        Assert.Equal(String.Empty, SoundHelper.ExtractInlineSoundCue(plain))
        Assert.Equal("no cue {s } here", plain)
    End Sub
End Class
