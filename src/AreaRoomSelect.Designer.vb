Partial Public Class AreaRoomSelect
    Inherits Form

    Private ReadOnly areaLabel As New Label()
    Private ReadOnly areaListBox As New ListBox()
    Private ReadOnly roomTypeLabel As New Label()
    Private ReadOnly roomTypeBox As New ComboBox()
    Private ReadOnly roomListBox As New ListBox()
    Private ReadOnly joinButton As New Button()
    Private ReadOnly createButton As New Button()
    Private ReadOnly closeButton As New Button()
End Class
