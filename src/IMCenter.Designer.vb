Partial Public Class IMCenter
    Inherits Form

    Private ReadOnly conversationListBox As New ListBox()
    Private ReadOnly conversationTextBox As New TextBox()
    Private ReadOnly sendToLabel As New Label()
    Private ReadOnly sendToBox As New TextBox()
    Private ReadOnly messageEntryBox As New TextBox()
    Private ReadOnly sendButton As New Button()
End Class
