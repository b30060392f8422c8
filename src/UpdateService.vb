Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Web.Script.Serialization

Public NotInheritable Class UpdateService
    ''' <summary>
    ''' One shared serializer parses every manifest response.
    ''' </summary>
    Private Shared ReadOnly Serializer As New JavaScriptSerializer()

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members and cannot be
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function GetCurrentVersion() As Version
        Dim assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version
        If assemblyVersion IsNot Nothing Then Return assemblyVersion

        Dim parsedVersion As Version = Nothing
        If Version.TryParse(Application.ProductVersion, parsedVersion) Then
            Return parsedVersion
        End If

        Return New Version(1, 0, 0, 0)
    End Function

    Public Shared Function GetManifestUrl() As String
        ' An environment variable, trimmed, overrides the built-in manifest address; an empty or
        ' whitespace-only value is ignored.
        Dim overrideUrl = Environment.GetEnvironmentVariable("PRODIGY_UPDATE_MANIFEST_URL")
        If Not String.IsNullOrWhiteSpace(overrideUrl) Then
            Return overrideUrl.Trim()
        End If

        Return "https://updates.example/api/client-release"
    End Function

    ''' <summary>
    ''' Returns Nothing on success and a user-facing message on any failure, so callers test the
    ''' result for Nothing instead of catching exceptions. Success means the installer was started,
    ''' not that it finished.
    ''' </summary>
    Public Shared Function DownloadAndLaunchInstaller(info As ClientUpdateInfo) As String
        If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.InstallerUrl) Then
            Return "The update server did not provide a valid installer download URL."
        End If
        ' The installer is run once downloaded, so it is only fetched over HTTPS.
        If Not info.InstallerUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Return "The update server did not provide an HTTPS installer download URL."
        End If

        Try
            Dim tempDirectory = Path.Combine(Path.GetTempPath(), "ProdigyCommunicatorRebuild")
            Directory.CreateDirectory(tempDirectory)
            ' A missing version text becomes "latest" and invalid filename characters are
            ' replaced, so version 1.2.3 is saved as ProdigyCommunicatorSetup-1.2.3.exe in the
            ' temp subfolder.
            Dim versionSegment = MakeSafeFileSegment(If(info.LatestVersionText, "latest"))
            Dim installerPath = Path.Combine(tempDirectory, String.Format("ProdigyCommunicatorSetup-{0}.exe", versionSegment))

            Using client As New WebClient()
                client.DownloadFile(info.InstallerUrl, installerPath)
            End Using

            ' Shell execution starts the downloaded executable with the temp folder as its working
            ' directory.
            Process.Start(New ProcessStartInfo(installerPath) With {
                .UseShellExecute = True,
                .WorkingDirectory = tempDirectory
            })
            Return Nothing
        Catch ex As Exception
            Return "The update download could not be completed." & Environment.NewLine & Environment.NewLine & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Network and JSON errors here are not caught and reach the caller. The no-cache header asks
    ''' caches along the way not to serve a stale manifest.
    ''' </summary>
    Public Shared Async Function CheckForUpdatesAsync() As Task(Of ClientUpdateInfo)
        Dim response As String
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.CacheControl) = "no-cache"
            response = Await client.DownloadStringTaskAsync(New Uri(GetManifestUrl()))
        End Using

        ' Only a top-level JSON object deserializes to a dictionary; an array or a plain value
        ' gives Nothing here.
        Dim payload = TryCast(Serializer.DeserializeObject(response), Dictionary(Of String, Object))
        If payload Is Nothing Then Return Nothing

        Dim currentVersion = GetCurrentVersion()
        ' latest_version is preferred, and version is read only when that is missing or blank.
        Dim latestVersionText = ReadString(payload, "latest_version")
        If String.IsNullOrWhiteSpace(latestVersionText) Then
            latestVersionText = ReadString(payload, "version")
        End If

        Dim latestVersion As Version = Nothing
        ' Version.TryParse needs two to four numeric parts, so "2.1" parses but "2" or an empty
        ' string does not. In that case only CurrentVersion is set and LatestVersion stays
        ' Nothing.
        If Not Version.TryParse(latestVersionText, latestVersion) Then
            Return New ClientUpdateInfo With {
                .CurrentVersion = currentVersion
            }
        End If

        ' Absent fields come back from ReadString as empty strings, so a manifest without
        ' installer_url gives an empty InstallerUrl, which DownloadAndLaunchInstaller rejects.
        Return New ClientUpdateInfo With {
            .CurrentVersion = currentVersion,
            .LatestVersion = latestVersion,
            .LatestVersionText = latestVersionText,
            .InstallerUrl = ReadString(payload, "installer_url"),
            .ReleaseNotes = ReadString(payload, "release_notes"),
            .PublishedAt = ReadString(payload, "published_at")
        }
    End Function

    ''' <summary>
    ''' Missing keys and null values give an empty string, never Nothing. Any other value is
    ''' converted with ToString and trimmed, so a numeric 2 becomes "2".
    ''' </summary>
    Private Shared Function ReadString(payload As IDictionary(Of String, Object), key As String) As String
        If payload Is Nothing OrElse Not payload.ContainsKey(key) OrElse payload(key) Is Nothing Then
            Return String.Empty
        End If

        Return payload(key).ToString().Trim()
    End Function

    ''' <summary>
    ''' Replaces each character not allowed in file names with an underscore, so "1.2/3" becomes
    ''' "1.2_3". The value must not be Nothing, which is why the caller substitutes "latest".
    ''' </summary>
    Private Shared Function MakeSafeFileSegment(value As String) As String
        Dim result = value
        For Each invalidChar As Char In Path.GetInvalidFileNameChars()
            result = result.Replace(invalidChar, "_"c)
        Next
        Return result
    End Function
End Class
