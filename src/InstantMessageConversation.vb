''' <summary>
''' Pairs a peer name and conversation id, both fixed at construction, with a mutable transcript.
''' The transcript starts as an empty string rather than Nothing, so callers can append to it at
''' once.
''' </summary>
Public Class InstantMessageConversation
    Private ReadOnly mConversationWith As String
    Private ReadOnly mConversationId As String

    Public Sub New(conversationWith As String, conversationId As String)
        Me.mConversationWith = conversationWith
        Me.mConversationId = conversationId
        ConversationText = String.Empty
    End Sub

    Public Property ConversationText As String

    Public ReadOnly Property ConversationWith As String
        Get
            Return mConversationWith
        End Get
    End Property

    Public ReadOnly Property ConversationId As String
        Get
            Return mConversationId
        End Get
    End Property
End Class
