''' <summary>
''' One room of an AREALIST record. The arguments follow the parsed order: area, name, ENTRY flag,
''' TEXT flag, type, minimum access, capacity, then the last field (the room's owner).
''' </summary>
Public Class ChatRoom
    Public Enum RoomType
        ProdigyRoom
        MemberRoom
        AuditoriumRoom
        PrivateRoom
    End Enum

    Private ReadOnly mChatRoomName As String
    Private ReadOnly mHasEntryPassword As Boolean
    Private ReadOnly mHasTextPassword As Boolean
    Private ReadOnly mChatRoomType As RoomType

    Public Sub New(area As ChatArea, roomName As String, hasEntryPassword As Boolean, hasTextPassword As Boolean, roomType As RoomType, minimumAccess As Integer, capacity As Integer, owner As String)
        mChatRoomName = roomName
        mHasEntryPassword = hasEntryPassword
        mHasTextPassword = hasTextPassword
        mChatRoomType = roomType
    End Sub

    Public ReadOnly Property ChatRoomName As String
        Get
            Return mChatRoomName
        End Get
    End Property

    Public ReadOnly Property HasEntryPassword As Boolean
        Get
            Return mHasEntryPassword
        End Get
    End Property

    Public ReadOnly Property HasTextPassword As Boolean
        Get
            Return mHasTextPassword
        End Get
    End Property

    Public ReadOnly Property ChatRoomType As RoomType
        Get
            Return mChatRoomType
        End Get
    End Property
End Class
