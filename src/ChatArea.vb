''' <summary>
''' One chat area and the rooms the server last listed for it. The room list is the same instance
''' for the area's lifetime, so UserSession can clear and refill it.
''' </summary>
Public Class ChatArea
    Private ReadOnly mChatRoomArea As String
    Private ReadOnly mRoomsInArea As List(Of ChatRoom)

    Public Sub New(areaName As String, rooms As List(Of ChatRoom))
        mChatRoomArea = areaName
        mRoomsInArea = If(rooms, New List(Of ChatRoom))
    End Sub

    Public ReadOnly Property ChatRoomArea As String
        Get
            Return mChatRoomArea
        End Get
    End Property

    Public ReadOnly Property RoomsInArea As List(Of ChatRoom)
        Get
            Return mRoomsInArea
        End Get
    End Property
End Class
