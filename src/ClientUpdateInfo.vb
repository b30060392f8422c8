''' <summary>
''' Compares the running version with the latest published one. UpdateAvailable is true only when
''' both versions are set, the latest is strictly newer component by component (1.10 beats 1.2), and
''' an installer URL is given.
''' </summary>
Public Class ClientUpdateInfo

    Public Property CurrentVersion As Version
    Public Property LatestVersion As Version
    Public Property LatestVersionText As String
    Public Property InstallerUrl As String
    Public Property ReleaseNotes As String
    Public Property PublishedAt As String

    Public ReadOnly Property UpdateAvailable As Boolean
        Get
            Return CurrentVersion IsNot Nothing AndAlso
                   LatestVersion IsNot Nothing AndAlso
                   LatestVersion > CurrentVersion AndAlso
                   Not String.IsNullOrWhiteSpace(InstallerUrl)
        End Get
    End Property
End Class
