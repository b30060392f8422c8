Partial Public Class ChatWindow
    Inherits Form

    Private ReadOnly transcriptBox As New TextBox()
    Private ReadOnly memberListBox As New ListBox()
    Private ReadOnly messageEntryBox As New TextBox()
    Private ReadOnly sendButton As New Button()
    Private ReadOnly infoButton As New Button()
    Private ReadOnly imButton As New Button()
    Private ReadOnly alertButton As New Button()
    Private ReadOnly kickButton As New Button()
End Class
