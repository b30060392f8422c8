Partial Public Class IncomingInstantMessage
    Inherits Form

    Private ReadOnly promptLabel As New Label()
    Private ReadOnly senderListBox As New ListBox()
    Private ReadOnly readButton As New Button()
End Class
