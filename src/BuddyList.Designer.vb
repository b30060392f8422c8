Partial Public Class BuddyList
    Inherits Form

    Private ReadOnly titleLabel As New Label()
    Private ReadOnly buddyHost As New Panel()
    Private ReadOnly buddyListBox As New ListBox()
    Private ReadOnly addButton As New Button()
    Private ReadOnly imButton As New Button()
    Private ReadOnly removeButton As New Button()
    Private ReadOnly closeButton As New Button()
    Private ReadOnly snapTimer As New Timer()
End Class
