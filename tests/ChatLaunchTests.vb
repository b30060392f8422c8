''' <summary>
''' Checks the chat launch screen and the area and room list, with a test server standing in for the
''' real one. OpenRoomList signs in, opens the room list, feeds it an area list, chooses Sports and
''' answers that area's request with four rooms. The tests then check the greeting and the jump,
''' type filtering, the handling of a reply for an area not chosen, password entry on joining, and
''' room creation.
''' </summary>
Public Class ChatLaunchTests
    Inherits WindowTestBase

    ''' <summary>
    ''' Rooms are separated by '#' and fields by ','. Only Locker Room has ENTRY in its fourth
    ''' field, and the join test relies on it being the room that asks for a password.
    ''' </summary>
    Private Const SportsRooms As String = "1,Stadium,PRODIGY,,,0,25,SYSTEM#2,Bleachers,MEMBER,,,0,25,Sam#3,Locker Room,MEMBER,ENTRY,,0,4,Sam#4,Arena,AUDITORIUM,,,0,100,SYSTEM"

    Private Function OpenRoomList() As AreaRoomSelect
        SignIn()
        Click(WindowPointers.ChatLaunch, "pickRoomButton")
        WaitUntil(Function() WindowPointers.AreaSelect IsNot Nothing AndAlso WindowPointers.AreaSelect.Visible, "the room list")
        Server.Send("CHAT|LISTOFAREAS|0|0|Lobby,Sports")
        Dim areas As ListBox = Part(Of ListBox)(WindowPointers.AreaSelect, "areaListBox")
        WaitUntil(Function() areas.Items.Contains("Sports"), "the Sports area")
        areas.SelectedItem = "Sports"
        ' The reply must wait for the Sports request, because the list ignores replies for an area
        ' that is not chosen.
        Server.WaitForLine("CHAT|AREALIST|0|0|Sports")
        Server.Send("CHAT|AREALIST|0|Sports|" & SportsRooms)
        Return WindowPointers.AreaSelect
    End Function

    Private Function ShownRooms(roomList As AreaRoomSelect) As String()
        Return Part(Of ListBox)(roomList, "roomListBox").Items.Cast(Of ChatRoom)().Select(Function(room) room.ChatRoomName).ToArray()
    End Function

    <Fact>
    Public Sub TheLaunchScreenGreetsTheMemberAndJumpsToTheJumpRoom()
        SignIn()
        Assert.Contains("alice", Part(Of Label)(WindowPointers.ChatLaunch, "greetingLabel").Text)

        Click(WindowPointers.ChatLaunch, "jumpButton")

        ' The jump sends 0 in the last field, where an entry-room join carries the password given.
        Server.WaitForLine("CHAT|JOIN|Lobby|Anything|0")
    End Sub

    <Fact>
    Public Sub TheRoomListFillsFromTheServerAndFiltersByType()
        Dim roomList As AreaRoomSelect = OpenRoomList()

        WaitUntil(Function() ShownRooms(roomList).Length = 1, "the Sports rooms")
        Assert.Equal({"Stadium"}, ShownRooms(roomList))

        Part(Of ComboBox)(roomList, "roomTypeBox").SelectedIndex = 1
        Assert.Equal(ChatRoom.RoomType.MemberRoom, roomList.SelectedRoomType)
        Assert.Equal({"Bleachers", "Locker Room"}, ShownRooms(roomList))

        ' A reply for an area that is not chosen leaves the list alone.
        Server.Send("CHAT|AREALIST|0|Lobby|1,Elsewhere,MEMBER,,,0,25,SYSTEM")
        Settle()
        Assert.Equal({"Bleachers", "Locker Room"}, ShownRooms(roomList))
    End Sub

    <Fact>
    Public Sub JoiningAnEntryRoomSendsThePasswordGivenAndTheJoinClosesTheList()
        Dim roomList As AreaRoomSelect = OpenRoomList()
        Part(Of ComboBox)(roomList, "roomTypeBox").SelectedIndex = 1
        WaitUntil(Function() ShownRooms(roomList).Length = 2, "the member rooms")

        Click(roomList, "joinButton")
        Settle()
        ' Joining with no room selected sends no JOIN line at all.
        Assert.DoesNotContain(Server.Lines, Function(line) line.StartsWith("CHAT|JOIN|"))

        Part(Of ListBox)(roomList, "roomListBox").SelectedIndex = 1
        ' The password prompt is answered with "letmein", which the JOIN line must carry.
        AnswerDialog(Sub() Click(roomList, "joinButton"), "letmein")
        Server.WaitForLine("CHAT|JOIN|Sports|Locker Room|letmein")

        Server.Send("CHAT|JOIN|SUCCESS|Sports|Locker Room")
        WaitUntil(Function() roomList.IsDisposed, "the room list to close")
        Assert.True(WindowPointers.ChatWindow.Visible)
    End Sub

    <Fact>
    Public Sub CreateRoomSendsTheNameAndKindAndIgnoresABlankName()
        Dim roomList As AreaRoomSelect = OpenRoomList()

        AnswerDialog(Sub() Click(roomList, "createButton"), "   ")
        ' A blank name ("   ") must send no CREATE. Type index 3 should then produce the PRIVATE
        ' kind, and Assert.Single checks that only this one request was sent.
        Part(Of ComboBox)(roomList, "roomTypeBox").SelectedIndex = 3
        AnswerDialog(Sub() Click(roomList, "createButton"), "My Den")

        Server.WaitForLine("CHAT|CREATE|Sports|PRIVATE|My Den")
        Assert.Single(Server.Lines, Function(line) line.StartsWith("CHAT|CREATE|"))
    End Sub
End Class
