Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ServiceTests

    <Fact>
    Public Sub SavedPasswordIsProtectedOnDiskAndComesBackOnLoad()
        ' A fresh folder under the temp path, named by a new GUID, is set as XDG_CONFIG_HOME so
        ' the preferences file is written there and found by searching every subfolder.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "prodigy-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)

        Dim preferences As New AppPreferences() With {.SavedUserId = "alice", .SavedPassword = "open sesame", .AutoLogOnEnabled = True}
        preferences.Save()

        Dim saved As String = IO.File.ReadAllText(IO.Directory.GetFiles(folder, "preferences.xml", IO.SearchOption.AllDirectories).Single())
        ' The password must not appear as plain text in the saved file, yet Load must return it
        ' unchanged.
        Assert.DoesNotContain("open sesame", saved)
        Dim loaded As AppPreferences = AppPreferences.Load()
        Assert.Equal("open sesame", loaded.SavedPassword)
        Assert.True(loaded.AutoLogOnEnabled AndAlso loaded.HasSavedCredentials())
    End Sub

    <Fact>
    Public Sub ConnectorCarriesOneLineEachWayAndReportsTheClose()
        ' Port 0 lets the operating system pick a free port, read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim received As New Concurrent.ConcurrentQueue(Of String)
        Dim closed As New ManualResetEventSlim()
        Dim connector As New ClientConnector("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, False)
        AddHandler connector.LineReceived, Sub(line) received.Enqueue(line)
        AddHandler connector.ConnectionClosed, Sub() closed.Set()

        Assert.True(connector.Connect())
        Using peer As TcpClient = listener.AcceptTcpClient(),
              reader As New IO.StreamReader(peer.GetStream()),
              writer As New IO.StreamWriter(peer.GetStream()) With {.AutoFlush = True}
            ' The CR LF embedded in the text is removed before sending, so the peer reads the
            ' single line "twolines".
            connector.SendLine("CHAT|SEND|0|0|two" & vbCrLf & "lines")
            Assert.Equal("CHAT|SEND|0|0|twolines", reader.ReadLine())
            writer.WriteLine("CHAT|FROM|bob|0|hi")
            ' Waits up to five seconds for the reply to arrive before the Using block closes the
            ' peer; that close is what must raise ConnectionClosed.
            SpinWait.SpinUntil(Function() received.Count > 0, 5000)
        End Using

        Assert.True(closed.Wait(5000))
        ' Exactly one line arrives, without its line ending.
        Assert.Equal({"CHAT|FROM|bob|0|hi"}, received)
        connector.Dispose()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub ConnectorReportsFailureWhenNothingListens()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The listener is stopped at once, leaving a port with nothing listening, so Connect must
        ' return False rather than throw.
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()

        Dim connector As New ClientConnector("127.0.0.1", port, False)
        Assert.False(connector.Connect())
        Assert.False(connector.IsConnected)

        ' Once something listens, the same connector connects, and Dispose still closes it.
        Dim closed As New ManualResetEventSlim()
        AddHandler connector.ConnectionClosed, Sub() closed.Set()
        ' The same port is listened on again to show a connector that failed once can still
        ' connect, and that Dispose raises ConnectionClosed.
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Assert.True(connector.Connect())
        Using peer As TcpClient = listener.AcceptTcpClient()
            connector.Dispose()
            Assert.True(closed.Wait(5000))
        End Using
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Cases: 99.1 is taken as newer than the running build, so an update is offered; "CURRENT" is
    ''' replaced by the running version and read from a "version" key, so it is found but not
    ''' offered; "soon" is no version, so LatestVersion is Nothing and nothing is offered.
    ''' </summary>
    <Theory>
    <InlineData("{""latest_version"":""99.1"",""installer_url"":""http://127.0.0.1/setup.exe"",""release_notes"":""New rooms""}", True, "99.1")>
    <InlineData("{""version"":""CURRENT"",""installer_url"":""http://127.0.0.1/setup.exe""}", False, "CURRENT")>
    <InlineData("{""latest_version"":""soon""}", False, Nothing)>
    Public Async Function UpdateCheckReadsTheManifestItIsPointedAt(manifest As String, expectUpdate As Boolean, expectVersion As String) As Task
        Dim current As String = UpdateService.GetCurrentVersion().ToString()
        Dim manifestPath As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(manifestPath, manifest.Replace("CURRENT", current))
        ' The manifest is served from a local file through a file URI given in this variable.
        Environment.SetEnvironmentVariable("PRODIGY_UPDATE_MANIFEST_URL", New Uri(manifestPath).AbsoluteUri)
        Try
            Dim info As ClientUpdateInfo = Await UpdateService.CheckForUpdatesAsync()

            Assert.Equal(expectUpdate, info.UpdateAvailable)
            ' The null-conditional gives Nothing when no version was read, matching the third
            ' case.
            Assert.Equal(If(expectVersion Is Nothing, Nothing, expectVersion.Replace("CURRENT", current)), info.LatestVersion?.ToString())
        Finally
            ' Cleared in Finally so other tests read the default manifest location again.
            Environment.SetEnvironmentVariable("PRODIGY_UPDATE_MANIFEST_URL", Nothing)
        End Try
    End Function

    <Fact>
    Public Async Function AnInstallerNotOfferedOverHttpsIsNeitherFetchedNorRun() As Task
        Dim offered As String = IO.Path.GetTempFileName()
        Dim manifestPath As String = IO.Path.GetTempFileName()
        ' The installer_url is a file URI, not an HTTPS address, so the installer must be refused.
        IO.File.WriteAllText(manifestPath, "{""latest_version"":""98.7.6.5"",""installer_url"":""" & New Uri(offered).AbsoluteUri & """}")
        Dim installerPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ProdigyCommunicatorRebuild", "ProdigyCommunicatorSetup-98.7.6.5.exe")
        ' Any file left by an earlier run is removed first, so the check below proves this run
        ' fetched nothing.
        If IO.File.Exists(installerPath) Then IO.File.Delete(installerPath)
        Environment.SetEnvironmentVariable("PRODIGY_UPDATE_MANIFEST_URL", New Uri(manifestPath).AbsoluteUri)
        Try
            Dim info As ClientUpdateInfo = Await UpdateService.CheckForUpdatesAsync()

            ' The refusal comes back as a message that names HTTPS, and no installer is written.
            Assert.Contains("HTTPS", UpdateService.DownloadAndLaunchInstaller(info))
            Assert.False(IO.File.Exists(installerPath))
        Finally
            Environment.SetEnvironmentVariable("PRODIGY_UPDATE_MANIFEST_URL", Nothing)
        End Try
    End Function
End Class
