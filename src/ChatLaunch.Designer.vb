Partial Public Class ChatLaunch
    Inherits Form

    Private ReadOnly greetingLabel As New Label()
    Private ReadOnly jumpButton As New Button()
    Private ReadOnly pickRoomButton As New Button()
End Class
