Partial Public Class MemberInformation
    Inherits Form

    Private ReadOnly lblMemberName As New Label()
    Private ReadOnly lblMemberId As New Label()
    Friend ReadOnly lblCityState As New Label()
    Friend ReadOnly lbInterests As New Label()
    Private ReadOnly closeButton As New Button()
End Class
