''' <summary>
''' Shared slots holding one reference per application window, so forms can reach each other without
''' passing references around; nothing here assigns or clears them, so each slot is Nothing until
''' set elsewhere.
''' </summary>
Public Class WindowPointers

    Public Shared Property MainWindow As MainWindow
    Public Shared Property SignOn As SignOn
    Public Shared Property ChatLaunch As ChatLaunch
    Public Shared Property WebBrowserWindow As ProdigyWebBrowser
    Public Shared Property AreaSelect As AreaRoomSelect
    Public Shared Property ChatWindow As ChatWindow
    Public Shared Property BuddyListWindow As BuddyList
    Public Shared Property IMCenter As IMCenter
    Public Shared Property IncomingInstantMessage As IncomingInstantMessage
    Public Shared Property MemberInformation As MemberInformation
    Public Shared Property SetupOptions As SetupOptions
    Public Shared Property BugReport As BugReport
    Public Shared Property AlertCenter As AlertCenter

End Class
