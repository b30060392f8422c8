Partial Public Class SignOn
    Inherits Form

    Private ReadOnly titleLabel As New Label()
    Private ReadOnly userIdLabel As New Label()
    Private ReadOnly userIdBox As New TextBox()
    Private ReadOnly passwordLabel As New Label()
    Private ReadOnly passwordBox As New TextBox()
    Private ReadOnly jumpAreaLabel As New Label()
    Private ReadOnly jumpAreaBox As New TextBox()
    Private ReadOnly jumpRoomLabel As New Label()
    Private ReadOnly jumpRoomBox As New TextBox()
    Private ReadOnly autoLogOnCheckBox As New CheckBox()
    Private ReadOnly signOnButton As New Button()
End Class
