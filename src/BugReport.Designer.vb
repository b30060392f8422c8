Partial Public Class BugReport
    Inherits Form

    Private ReadOnly promptLabel As New Label()
    Private ReadOnly descriptionBox As New TextBox()
    Private ReadOnly sendButton As New Button()
    Private ReadOnly cancelButtonControl As New Button()
End Class
