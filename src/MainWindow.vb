''' <summary>
''' Main application form that owns the server connection, the shared user session and the
''' system-tray icon, and opens or closes every other window through the shared WindowPointers
''' registry. Sign-in flows from the Shown event or the sign-on dialog into ConnectAndSignIn, which
''' sends a LOGIN line. Server replies arrive on LineReceived, are marshalled to the UI thread,
''' split on pipes and routed by category to the USER, CHAT and IMSG parsers, which update the
''' session and the open windows. Closing or minimizing only hides the form to the tray;
''' ShutdownApplication sets shuttingDown first so that the real close can go through. The
''' authenticatedSession and signInInProgress flags decide whether navigation is allowed and how a
''' dropped connection is reported.
''' </summary>
Public Class MainWindow
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' One session object for the whole client. It is passed into the constructor of every child
    ''' window created here, so those windows all read and write the same state.
    ''' </summary>
    Private ReadOnly Session As New UserSession()
    ''' <summary>
    ''' Loaded once when the form is built. CompleteSignIn updates the saved credentials and jump
    ''' targets and then saves them.
    ''' </summary>
    Private ReadOnly appPreferences As AppPreferences = AppPreferences.Load()
    ''' <summary>
    ''' Tray items built in code rather than in the designer. ConfigureTrayMenu orders them and
    ''' attaches their Click handlers.
    ''' </summary>
    Private ReadOnly trayBuddyListMenuItem As New ToolStripMenuItem("Buddy List")
    Private ReadOnly traySeparatorMain As New ToolStripSeparator()
    Private ReadOnly trayHomeMenuItem As New ToolStripMenuItem("Home")
    Private ReadOnly trayChatMenuItem As New ToolStripMenuItem("Chat")
    Private ReadOnly trayMiniChatMenuItem As New ToolStripMenuItem("Mini Chat")
    Private ReadOnly trayEmailMenuItem As New ToolStripMenuItem("E-mail")
    Private ReadOnly trayWebMenuItem As New ToolStripMenuItem("Web")
    Private ReadOnly trayBbsMenuItem As New ToolStripMenuItem("BBs")
    Private ReadOnly traySignOffMenuItem As New ToolStripMenuItem("Sign Off")
    ''' <summary>
    ''' Set once by ShutdownApplication and never cleared. It lets FormClosing proceed, stops Resize
    ''' from hiding to the tray, makes the connection-closed handler return early, and turns repeat
    ''' shutdown calls into no-ops.
    ''' </summary>
    Private shuttingDown As Boolean
    Private mainBackdrop As Bitmap
    ''' <summary>
    ''' Replaced on every sign-in attempt. It is Nothing after log-off, after shutdown, and after
    ''' the server closes an established connection.
    ''' </summary>
    Private connector As ClientConnector
    ''' <summary>
    ''' True from the start of ConnectAndSignIn until a LOGIN reply, the offline fallback, or a
    ''' dropped connection clears it. While it is set, a closed connection is reported as a failed
    ''' sign-in instead of being dropped quietly.
    ''' </summary>
    Private signInInProgress As Boolean
    ''' <summary>
    ''' Makes sure the "still running" balloon appears only the first time the window is hidden to
    ''' the tray.
    ''' </summary>
    Private trayBalloonShown As Boolean
    ''' <summary>
    ''' First choice when restoring from the tray. It is seeded with this form in Load and updated
    ''' each time a window is opened through this class.
    ''' </summary>
    Private lastFocusedWindow As Form
    ''' <summary>
    ''' Checked by EnsureAuthenticatedForNavigation. CompleteSignIn sets it, and that includes the
    ''' offline fallback, so it means "signed in locally" rather than "accepted by a server".
    ''' </summary>
    Private authenticatedSession As Boolean
    ''' <summary>
    ''' Re-entry guard so that a second click during an update check does nothing until the first
    ''' check finishes.
    ''' </summary>
    Private updateCheckInProgress As Boolean

    Public ReadOnly Property CurrentSession() As UserSession
        Get
            Return Session
        End Get
    End Property

    Public ReadOnly Property IsShuttingDown() As Boolean
        Get
            Return shuttingDown
        End Get
    End Property

    ''' <summary>
    ''' False both when no connector exists and when the existing connector reports that it is not
    ''' connected.
    ''' </summary>
    Public ReadOnly Property IsServerConnected() As Boolean
        Get
            Return connector IsNot Nothing AndAlso connector.IsConnected
        End Get
    End Property

    Public ReadOnly Property Preferences() As AppPreferences
        Get
            Return appPreferences
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated() As Boolean
        Get
            Return authenticatedSession
        End Get
    End Property

    ''' <summary>
    ''' Registers this instance after InitializeComponent has run, so other forms that reach it
    ''' through WindowPointers find the designer controls already created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        WindowPointers.MainWindow = Me
    End Sub

    ''' <summary>
    ''' ApplyReadableMenuSurface runs after the theme helper so that its menu colors are the ones
    ''' that stick. TrackWindowActivity(Me) gives the tray restore a valid target before any other
    ''' window exists.
    ''' </summary>
    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = AssetLoader.LoadIcon("prodstarico.ico")
        mainBackdrop = AssetLoader.LoadBitmap("p_star.png")
        BackColor = Color.White
        WindowState = FormWindowState.Maximized
        AboutToolStripMenuItem.Image = AssetLoader.LoadBitmap("about-64.png")
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        ApplyReadableMenuSurface()
        InitializeTray()
        TrackWindowActivity(Me)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Gives the menu bar one fixed background with black text and passes the same color down
    ''' through every item.
    ''' </summary>
    Private Sub ApplyReadableMenuSurface()
        Dim readableBackColor As Color = ColorTranslator.FromHtml("#BCBDBC")
        MenuStrip1.BackColor = readableBackColor
        MenuStrip1.ForeColor = Color.Black

        For Each item As ToolStripItem In MenuStrip1.Items
            ApplyReadableMenuItem(item, readableBackColor)
        Next
    End Sub

    ''' <summary>
    ''' Walks the menu depth-first. Every item gets the colors, but only ToolStripMenuItem entries
    ''' have drop-downs, so separators and other item types end the recursion.
    ''' </summary>
    Private Sub ApplyReadableMenuItem(item As ToolStripItem, menuBackColor As Color)
        item.BackColor = menuBackColor
        item.ForeColor = Color.Black

        Dim menuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
        If menuItem IsNot Nothing Then
            menuItem.DropDown.BackColor = menuBackColor
            menuItem.DropDown.ForeColor = Color.Black

            For Each childItem As ToolStripItem In menuItem.DropDownItems
                ApplyReadableMenuItem(childItem, menuBackColor)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Stretches the backdrop over the whole client area, but only when it loaded with a size above
    ''' 1x1 pixel. Clearing to white first means transparent pixels show white. The early Return
    ''' skips the base painter, which would otherwise paint over the image. If the image is missing
    ''' or tiny, the default background is painted instead.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        If mainBackdrop IsNot Nothing AndAlso mainBackdrop.Width > 1 AndAlso mainBackdrop.Height > 1 Then
            e.Graphics.Clear(Color.White)
            e.Graphics.DrawImage(mainBackdrop, ClientRectangle)
            Return
        End If

        MyBase.OnPaintBackground(e)
    End Sub

    ''' <summary>
    ''' With auto log-on turned on and saved credentials present, the client connects straight away.
    ''' Otherwise it shows the sign-on dialog.
    ''' </summary>
    Private Sub MainWindow_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If appPreferences.AutoLogOnEnabled AndAlso appPreferences.HasSavedCredentials() Then
            ' Blank saved jump targets fall back to "Lobby" and "Anything". ConnectAndSignIn
            ' applies the same defaults again.
            Session.JumpArea = If(String.IsNullOrWhiteSpace(appPreferences.SavedJumpArea), "Lobby", appPreferences.SavedJumpArea)
            Session.JumpRoom = If(String.IsNullOrWhiteSpace(appPreferences.SavedJumpRoom), "Anything", appPreferences.SavedJumpRoom)
            ConnectAndSignIn(appPreferences.SavedUserId, appPreferences.SavedPassword, Session.JumpArea, Session.JumpRoom)
        Else
            OpenSignOn()
        End If
    End Sub

    ''' <summary>
    ''' Can be called from several paths: first run, log-off, failed sign-in, and blocked
    ''' navigation. It reuses the live sign-on dialog or creates a new one, and refills it with the
    ''' saved credentials each time.
    ''' </summary>
    Public Sub OpenSignOn()
        Show()
        WindowState = FormWindowState.Maximized
        BringToFront()
        SendToBack()
        If WindowPointers.SignOn Is Nothing OrElse WindowPointers.SignOn.IsDisposed Then
            WindowPointers.SignOn = New SignOn(Me, Session)
        End If

        WindowPointers.SignOn.ApplySavedCredentials(appPreferences.SavedUserId, appPreferences.SavedPassword, appPreferences.SavedJumpArea, appPreferences.SavedJumpRoom)
        WindowPointers.SignOn.StartPosition = FormStartPosition.Manual
        ' Centers the dialog over this form using integer division. Example: Left 0, Width 1920
        ' and a dialog 400 wide give a left edge of 0 + (1920 - 400) \ 2 = 760.
        Dim centeredLeft As Integer = Me.Left + (Me.Width - WindowPointers.SignOn.Width) \ 2
        Dim centeredTop As Integer = Me.Top + (Me.Height - WindowPointers.SignOn.Height) \ 2
        ' Math.Max keeps the dialog's corner no further left or up than this form's corner. A
        ' dialog larger than the form would otherwise get a negative offset.
        WindowPointers.SignOn.Location = New Point(Math.Max(Me.Left, centeredLeft), Math.Max(Me.Top, centeredTop))
        ' An already visible dialog is only moved and focused. A new or hidden one is shown with
        ' this form as its owner.
        If Not WindowPointers.SignOn.Visible Then
            WindowPointers.SignOn.Show(Me)
        End If
        WindowPointers.SignOn.BringToFront()
        WindowPointers.SignOn.Activate()
    End Sub

    ''' <summary>
    ''' Used when a LOGIN fails or the connection drops during sign-in. It disables the signed-in
    ''' menus and hides the chat-related windows rather than closing them, then returns to sign-on.
    ''' Unlike LogOffCurrentSession, it leaves the connector in place.
    ''' </summary>
    Private Sub RestoreSignOnAfterFailedLogin()
        authenticatedSession = False
        InstantMessageToolStripMenuItem.Enabled = False
        ChatToolStripMenuItem.Enabled = False
        WebToolStripMenuItem.Enabled = False
        LogoffToolStripMenuItem.Enabled = False
        ChatOptionsToolStripMenuItem.Enabled = False

        If WindowPointers.ChatLaunch IsNot Nothing AndAlso Not WindowPointers.ChatLaunch.IsDisposed Then
            WindowPointers.ChatLaunch.Hide()
        End If

        If WindowPointers.AreaSelect IsNot Nothing AndAlso Not WindowPointers.AreaSelect.IsDisposed Then
            WindowPointers.AreaSelect.Hide()
        End If

        If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
            WindowPointers.ChatWindow.Hide()
        End If

        OpenSignOn()
    End Sub

    ''' <summary>
    ''' Detaches both handlers before disposing the connector, so this form gets no events from the
    ''' connection that is shutting down. It then closes the signed-in windows and reopens sign-on.
    ''' The application keeps running.
    ''' </summary>
    Public Sub LogOffCurrentSession()
        authenticatedSession = False
        SoundHelper.PlayVoiceSound(Session, "GOODBYE", False)
        InstantMessageToolStripMenuItem.Enabled = False
        ChatToolStripMenuItem.Enabled = False
        WebToolStripMenuItem.Enabled = False
        LogoffToolStripMenuItem.Enabled = False
        ChatOptionsToolStripMenuItem.Enabled = False

        If connector IsNot Nothing Then
            RemoveHandler connector.LineReceived, AddressOf HandleServerLineReceived
            RemoveHandler connector.ConnectionClosed, AddressOf HandleServerConnectionClosed
            connector.Dispose()
            connector = Nothing
        End If

        If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
            WindowPointers.ChatWindow.Close()
        End If

        If WindowPointers.BuddyListWindow IsNot Nothing AndAlso Not WindowPointers.BuddyListWindow.IsDisposed Then
            WindowPointers.BuddyListWindow.Close()
        End If

        If WindowPointers.IMCenter IsNot Nothing AndAlso Not WindowPointers.IMCenter.IsDisposed Then
            WindowPointers.IMCenter.Close()
        End If

        If WindowPointers.ChatLaunch IsNot Nothing AndAlso Not WindowPointers.ChatLaunch.IsDisposed Then
            WindowPointers.ChatLaunch.Close()
        End If

        If WindowPointers.WebBrowserWindow IsNot Nothing AndAlso Not WindowPointers.WebBrowserWindow.IsDisposed Then
            WindowPointers.WebBrowserWindow.Close()
        End If

        OpenSignOn()
    End Sub

    ''' <summary>
    ''' The first call does the work and later calls return at once. The tray icon is hidden first
    ''' so it does not stay behind after exit. Because shuttingDown is already true, the Close call
    ''' below passes through FormClosing without being cancelled, and ExitThread then ends the
    ''' message loop.
    ''' </summary>
    Public Sub ShutdownApplication()
        If shuttingDown Then
            Return
        End If

        shuttingDown = True
        SoundHelper.PlayVoiceSound(Session, "GOODBYE", False)
        NotifyIcon1.Visible = False

        If connector IsNot Nothing Then
            RemoveHandler connector.LineReceived, AddressOf HandleServerLineReceived
            RemoveHandler connector.ConnectionClosed, AddressOf HandleServerConnectionClosed
            connector.Dispose()
            connector = Nothing
        End If

        CloseWindow(WindowPointers.ChatWindow)
        CloseWindow(WindowPointers.BuddyListWindow)
        CloseWindow(WindowPointers.IMCenter)
        CloseWindow(WindowPointers.WebBrowserWindow)
        CloseWindow(WindowPointers.AreaSelect)
        CloseWindow(WindowPointers.ChatLaunch)
        CloseWindow(WindowPointers.SetupOptions)
        CloseWindow(WindowPointers.SignOn)

        Close()
        Application.ExitThread()
    End Sub

    ''' <summary>
    ''' Accepts Nothing and already disposed forms, so the shutdown list can name windows that were
    ''' never opened.
    ''' </summary>
    Private Sub CloseWindow(window As Form)
        If window IsNot Nothing AndAlso Not window.IsDisposed Then
            window.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns True once a LOGIN line has been sent; the outcome arrives later as a USER|LOGIN
    ''' reply handled by ParseUserMessage. Returns False after falling back to offline mode. The
    ''' session identity is filled in first, so it is already set when the reply comes back.
    ''' </summary>
    Public Function ConnectAndSignIn(userId As String, password As String, jumpArea As String, jumpRoom As String) As Boolean
        authenticatedSession = False
        Session.UserID = userId
        Session.CurrentNickName = If(String.IsNullOrWhiteSpace(userId), "Guest", userId)
        Session.TrueNickName = Session.CurrentNickName
        Session.JumpArea = If(String.IsNullOrWhiteSpace(jumpArea), "Lobby", jumpArea)
        Session.JumpRoom = If(String.IsNullOrWhiteSpace(jumpRoom), "Anything", jumpRoom)
        ' Marks the attempt before any connection exists, so a close during the handshake is
        ' treated as a failed sign-in.
        signInInProgress = True

        ' Any earlier connection is detached and disposed, so only one connector ever feeds the
        ' handlers.
        If connector IsNot Nothing Then
            RemoveHandler connector.LineReceived, AddressOf HandleServerLineReceived
            RemoveHandler connector.ConnectionClosed, AddressOf HandleServerConnectionClosed
            connector.Dispose()
        End If

        Dim hostName As String
        Dim portNumber As Integer
        Dim useTls As Boolean

        ' The production host is used only when it is enabled and not blank; a port of zero or
        ' less becomes 7000. Every other case targets loopback on port 7000 without TLS.
        If appPreferences.UseProductionServer AndAlso Not String.IsNullOrWhiteSpace(appPreferences.ProductionServerHost) Then
            hostName = appPreferences.ProductionServerHost.Trim()
            portNumber = If(appPreferences.ProductionServerPort > 0, appPreferences.ProductionServerPort, 7000)
            useTls = appPreferences.UseTlsForProductionServer
        Else
            hostName = "127.0.0.1"
            portNumber = 7000
            useTls = False
        End If

        ' Handlers are attached before Connect is called.
        connector = New ClientConnector(hostName, portNumber, useTls)
        AddHandler connector.LineReceived, AddressOf HandleServerLineReceived
        AddHandler connector.ConnectionClosed, AddressOf HandleServerConnectionClosed

        If connector.Connect() Then
            ' Example: user "bob" with password "pw" sends USER|LOGIN|bob|pw|0.
            DoSendToServer(String.Join("|", {"USER", "LOGIN", userId, password, "0"}))
            Return True
        End If

        ' Only for the local target. After a local server script is started, the UI thread is
        ' blocked for 2.5 seconds to give it time to listen, then one more connection is tried
        ' with the same settings.
        If Not appPreferences.UseProductionServer AndAlso TryLaunchLocalServer() Then
            Threading.Thread.Sleep(2500)

            connector = New ClientConnector(hostName, portNumber, useTls)
            AddHandler connector.LineReceived, AddressOf HandleServerLineReceived
            AddHandler connector.ConnectionClosed, AddressOf HandleServerConnectionClosed

            If connector.Connect() Then
                DoSendToServer(String.Join("|", {"USER", "LOGIN", userId, password, "0"}))
                Return True
            End If
        End If

        ' Offline fallback: the attempt flag is cleared and CompleteSignIn runs anyway, so the
        ' menus unlock without a server. The message shows the host and port of the last connector
        ' that was tried.
        signInInProgress = False
        CompleteSignIn(userId, jumpRoom)
        MessageBox.Show(Me, "Server not detected at " & connector.Host & ":" & connector.Port.ToString() & "." & ControlChars.CrLf &
                             "The rebuild continued in offline mode.",
                             "Prodigy Service - Offline Mode",
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' True only if a process started and had not exited at the moment it was checked. The script
    ''' path is quoted so that spaces survive. Any exception from Process.Start, such as python not
    ''' being found, gives False.
    ''' </summary>
    Private Function TryLaunchLocalServer() As Boolean
        Dim scriptPath As String = GetLocalServerScriptPath()
        If String.IsNullOrEmpty(scriptPath) OrElse Not IO.File.Exists(scriptPath) Then
            Return False
        End If

        Try
            Dim startInfo As New ProcessStartInfo() With {
                .FileName = "python",
                .Arguments = """" & scriptPath & """",
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WorkingDirectory = IO.Path.GetDirectoryName(scriptPath)
            }

            Dim process As Process = Process.Start(startInfo)
            Return process IsNot Nothing AndAlso Not process.HasExited
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks in the startup folder and then up to three parent folders, and returns the first
    ''' match. GetFullPath collapses the ".." parts. Example: from &lt;root&gt;\bin\Debug it checks
    ''' Debug, bin, &lt;root&gt; and the folder above. Returns Nothing when no copy exists.
    ''' </summary>
    Private Function GetLocalServerScriptPath() As String
        Dim baseDirectory As String = Application.StartupPath
        Dim candidatePaths As New List(Of String) From {
            IO.Path.Combine(baseDirectory, "local_chat_server.py"),
            IO.Path.Combine(baseDirectory, "..", "local_chat_server.py"),
            IO.Path.Combine(baseDirectory, "..", "..", "local_chat_server.py"),
            IO.Path.Combine(baseDirectory, "..", "..", "..", "local_chat_server.py")
        }

        For Each candidate In candidatePaths
            Dim resolvedPath As String = IO.Path.GetFullPath(candidate)
            If IO.File.Exists(resolvedPath) Then
                Return resolvedPath
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Lines are silently dropped when there is no live connection, so callers in offline mode need
    ''' no checks of their own.
    ''' </summary>
    Public Sub DoSendToServer(message As String)
        If connector IsNot Nothing AndAlso connector.IsConnected Then
            connector.SendLine(message)
        End If
    End Sub

    ''' <summary>
    ''' Reached both from a server SUCCESS reply and from the offline fallback. It marks the session
    ''' as signed in, seeds default chat areas when the cache is empty, saves the credentials and
    ''' jump targets, enables the menus, plays the welcome sound and opens the chat launcher.
    ''' </summary>
    Public Sub CompleteSignIn(userId As String, jumpRoom As String)
        authenticatedSession = True
        Session.UserID = userId
        Session.CurrentNickName = If(String.IsNullOrWhiteSpace(userId), "Guest", userId)
        Session.TrueNickName = Session.CurrentNickName
        If Session.ChatAreaCache.Count = 0 Then
            Session.SeedDefaultChatAreas()
        End If
        If String.IsNullOrWhiteSpace(Session.JumpArea) Then
            Session.JumpArea = "Lobby"
        End If
        Session.JumpRoom = If(String.IsNullOrWhiteSpace(jumpRoom), "Anything", jumpRoom)
        appPreferences.SavedUserId = Session.UserID
        ' The password is taken from the live sign-on dialog when there is one. Otherwise the
        ' saved password is kept unchanged.
        appPreferences.SavedPassword = If(WindowPointers.SignOn IsNot Nothing AndAlso Not WindowPointers.SignOn.IsDisposed, WindowPointers.SignOn.CurrentPassword, appPreferences.SavedPassword)
        appPreferences.SavedJumpArea = Session.JumpArea
        appPreferences.SavedJumpRoom = Session.JumpRoom
        appPreferences.Save()
        ' Cleared here so that a later disconnect is no longer treated as a failed sign-in.
        signInInProgress = False
        InstantMessageToolStripMenuItem.Enabled = True
        ChatToolStripMenuItem.Enabled = True
        WebToolStripMenuItem.Enabled = True
        LogoffToolStripMenuItem.Enabled = True
        ChatOptionsToolStripMenuItem.Enabled = True
        SoundHelper.PlayVoiceSound(Session, "WELCOME", False)
        Show()
        WindowState = FormWindowState.Maximized
        BringToFront()

        Try
            If WindowPointers.ChatLaunch Is Nothing OrElse WindowPointers.ChatLaunch.IsDisposed Then
                WindowPointers.ChatLaunch = New ChatLaunch(Me, Session)
            End If

            WindowPointers.ChatLaunch.WindowState = FormWindowState.Maximized
            WindowPointers.ChatLaunch.Show()
            WindowPointers.ChatLaunch.BringToFront()
            ' This form is hidden only after the launcher has shown without an error, so the user
            ' never ends up with no visible window.
            Hide()
        Catch ex As Exception
            ' If anything in creating or showing the launcher throws, the area/room list opens as
            ' the fallback and the exception text is shown.
            If WindowPointers.AreaSelect Is Nothing OrElse WindowPointers.AreaSelect.IsDisposed Then
                WindowPointers.AreaSelect = New AreaRoomSelect(Me, Session)
            End If

            WindowPointers.AreaSelect.Show(Me)
            WindowPointers.AreaSelect.BringToFront()
            MessageBox.Show(Me, "The chat launch screen failed, so the rebuild opened the room list instead." & ControlChars.CrLf & ControlChars.CrLf & ex.ToString(),
                             "Prodigy Service - Login Fallback",
                             MessageBoxButtons.OK,
                             MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The connector may raise this event away from the UI thread. BeginInvoke queues the same
    ''' method on the UI thread, where InvokeRequired is False, so parsing always runs where forms
    ''' can be touched. The IsDisposed check avoids posting to a form that is already gone.
    ''' </summary>
    Private Sub HandleServerLineReceived(line As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf HandleServerLineReceived), line)
            Return
        End If

        ParseServerMessage(line)
    End Sub

    ''' <summary>
    ''' Ignored once shutdown has begun. During sign-in it shows a warning and returns to sign-on.
    ''' After sign-in, only the reference is dropped, so IsServerConnected reads False and sends
    ''' become no-ops, while the menus stay enabled.
    ''' </summary>
    Private Sub HandleServerConnectionClosed()
        If IsDisposed OrElse shuttingDown Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf HandleServerConnectionClosed))
            Return
        End If

        If signInInProgress Then
            signInInProgress = False
            MessageBox.Show(Me, "The connection closed before sign-in completed. Please try again.",
                                 "Prodigy Service - Sign-in",
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Warning)
            RestoreSignOnAfterFailedLogin()
            Return
        End If

        connector = Nothing
    End Sub

    ''' <summary>
    ''' Wire format is category|command|field2|field3|field4. Messages with fewer than two fields
    ''' and unknown categories are ignored. Example: CHAT|FROM|alice|0|hi splits into 5 parts and
    ''' goes to ParseChatMessage. Text after a fifth pipe ends up in parts beyond index 4, which no
    ''' handler here reads.
    ''' </summary>
    Private Sub ParseServerMessage(message As String)
        Dim parts As String() = message.Split("|"c)
        If parts.Length < 2 Then
            Return
        End If

        Select Case parts(0).ToUpperInvariant()
            Case "USER"
                ParseUserMessage(parts)
            Case "CHAT"
                ParseChatMessage(parts)
            Case "IMSG"
                ParseInstantMessage(parts)
        End Select
    End Sub
    ''' <summary>
    ''' The tray icon is made visible at startup, not only when the window hides.
    ''' </summary>
    Private Sub InitializeTray()
        NotifyIcon1.Icon = AssetLoader.LoadIcon("prodstarico.ico")
        NotifyIcon1.Text = "ProdStar Service"
        ConfigureTrayMenu()
        ThemeHelper.ApplyReadableToolStrip(TrayContextMenu)
        NotifyIcon1.Visible = True
    End Sub

    ''' <summary>
    ''' Clear followed by AddRange sets the final order and mixes designer items (Show, Settings)
    ''' with the code-built ones. The code-built items have no Handles clause, so their Click
    ''' handlers are attached here with AddHandler; this must run only once, because another call
    ''' would attach each handler a second time.
    ''' </summary>
    Private Sub ConfigureTrayMenu()
        ' One bitmap is made from the icon and shared by five items.
        Dim trayIcon As Bitmap = AssetLoader.LoadIcon("prodstarico.ico").ToBitmap()
        TrayContextMenu.Items.Clear()
        TrayContextMenu.Items.AddRange(New ToolStripItem() {
            trayBuddyListMenuItem,
            traySeparatorMain,
            TrayShowMenuItem,
            trayHomeMenuItem,
            trayChatMenuItem,
            trayMiniChatMenuItem,
            trayEmailMenuItem,
            trayWebMenuItem,
            trayBbsMenuItem,
            TraySettingsMenuItem,
            traySignOffMenuItem
        })

        TrayShowMenuItem.Text = "Show"
        TraySettingsMenuItem.Text = "Settings"
        trayBuddyListMenuItem.Image = trayIcon
        TrayShowMenuItem.Image = trayIcon
        trayHomeMenuItem.Image = trayIcon
        trayChatMenuItem.Image = trayIcon
        trayMiniChatMenuItem.Image = trayIcon
        TraySettingsMenuItem.Image = AssetLoader.LoadBitmap("bugicon.png")
        traySignOffMenuItem.Image = AssetLoader.LoadBitmap("about-64.png")

        AddHandler trayBuddyListMenuItem.Click, AddressOf TrayBuddyListMenuItem_Click
        AddHandler trayHomeMenuItem.Click, AddressOf TrayHomeMenuItem_Click
        AddHandler trayChatMenuItem.Click, AddressOf TrayChatMenuItem_Click
        AddHandler trayMiniChatMenuItem.Click, AddressOf TrayMiniChatMenuItem_Click
        AddHandler trayEmailMenuItem.Click, AddressOf TrayEmailMenuItem_Click
        AddHandler trayWebMenuItem.Click, AddressOf TrayWebMenuItem_Click
        AddHandler trayBbsMenuItem.Click, AddressOf TrayBbsMenuItem_Click
        AddHandler traySignOffMenuItem.Click, AddressOf TraySignOffMenuItem_Click
    End Sub

    Public Sub RestoreApplicationWindow()
        RestoreFromTray()
    End Sub

    ''' <summary>
    ''' Clears the hidden flag on the session before showing whichever window the user most likely
    ''' wants.
    ''' </summary>
    Private Sub RestoreFromTray()
        Session.ClientHidden = False
        ShowTrackedWindow(GetPreferredTrayWindow())
    End Sub

    ''' <summary>
    ''' Nothing and disposed forms are ignored, so the remembered window is live at the moment it is
    ''' stored. It can be disposed later, which GetPreferredTrayWindow checks for.
    ''' </summary>
    Public Sub TrackWindowActivity(window As Form)
        If window Is Nothing OrElse window.IsDisposed Then
            Return
        End If

        lastFocusedWindow = window
    End Sub

    ''' <summary>
    ''' Priority order: the last tracked window first, then the main feature windows, then this
    ''' form. The first one that exists and is not disposed wins. Because this form is in the list,
    ''' the final Return is reached only if this form itself is disposed.
    ''' </summary>
    Private Function GetPreferredTrayWindow() As Form
        Dim candidates As Form() = {
            lastFocusedWindow,
            WindowPointers.WebBrowserWindow,
            WindowPointers.ChatWindow,
            WindowPointers.IMCenter,
            WindowPointers.AreaSelect,
            WindowPointers.ChatLaunch,
            WindowPointers.SignOn,
            Me
        }

        For Each candidate In candidates
            If candidate IsNot Nothing AndAlso Not candidate.IsDisposed Then
                Return candidate
            End If
        Next

        Return Me
    End Function

    ''' <summary>
    ''' Minimized windows are returned to Normal first. This form is always shown maximized, and
    ''' other windows are shown only if they are hidden. The chosen window then becomes the new
    ''' tracked window.
    ''' </summary>
    Private Sub ShowTrackedWindow(target As Form)
        If target Is Nothing OrElse target.IsDisposed Then
            target = Me
        End If

        If target.WindowState = FormWindowState.Minimized Then
            target.WindowState = FormWindowState.Normal
        End If

        If target Is Me Then
            Show()
            WindowState = FormWindowState.Maximized
        ElseIf Not target.Visible Then
            target.Show()
        End If

        target.BringToFront()
        target.Activate()
        TrackWindowActivity(target)
    End Sub
    ''' <summary>
    ''' Field 1 picks the user command. Statuses are compared ignoring case, and reasons are
    ''' upper-cased. A LOGIN reply with any other status, or a FAIL without a reason field, is
    ''' ignored and leaves signInInProgress set.
    ''' </summary>
    Private Sub ParseUserMessage(parts As String())
        Select Case parts(1).ToUpperInvariant()
            Case "LOGIN"
                If parts.Length > 2 AndAlso parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                    ' Requests the area list and this user's info before finishing sign-in. The
                    ' replies come back later through the LISTOFAREAS and GETINFO cases.
                    DoSendToServer("CHAT|LISTOFAREAS|0|0|0")
                    DoSendToServer("USER|GETINFO|0|0|" & Session.CurrentNickName)
                    CompleteSignIn(Session.UserID, Session.JumpRoom)
                ElseIf parts.Length > 4 AndAlso parts(2).Equals("FAIL", StringComparison.CurrentCultureIgnoreCase) Then
                    signInInProgress = False
                    Dim subReason As String = parts(4).ToUpperInvariant()
                    Dim failureMessage As String
                    Select Case subReason
                        Case "NICKINUSE", "ALREADYEXISTS"
                            failureMessage = "That nickname is already in use. Please choose another."
                        Case "REQUIREMENTS"
                            failureMessage = "Nickname must be 3–12 letters or numbers. Please try again."
                        Case "INVALID"
                            failureMessage = "The ID or password was not accepted by the server."
                        Case "DISABLED"
                            failureMessage = "This account has been disabled on the server."
                        Case "THROTTLED"
                            failureMessage = "Too many sign-in attempts were received from this address. Please wait and try again."
                        Case Else
                            failureMessage = "Sign-in was rejected by the server."
                    End Select

                    MessageBox.Show(Me,
                                    failureMessage,
                                    "Prodigy Service - Sign-in",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                    RestoreSignOnAfterFailedLogin()
                End If
            ' Each field is applied only when present: nickname in field 2, a numeric access level
            ' in field 3, and an admin flag in field 4 given as "1" or "TRUE". Example:
            ' USER|SETTINGS|bob|5|1 sets level 5 with admin on. The chat window then refreshes its
            ' admin controls.
            Case "SETTINGS"
                If parts.Length > 2 AndAlso Not String.IsNullOrWhiteSpace(parts(2)) Then
                    Session.CurrentNickName = parts(2)
                    Session.TrueNickName = parts(2)
                End If

                Dim numericAccessLevel As Integer
                If parts.Length > 3 AndAlso Integer.TryParse(parts(3), numericAccessLevel) Then
                    Session.AccessLevel = numericAccessLevel
                End If

                If parts.Length > 4 Then
                    Session.AdministratorFlagOn = parts(4).Equals("1", StringComparison.CurrentCultureIgnoreCase) OrElse
                                                  parts(4).Equals("TRUE", StringComparison.CurrentCultureIgnoreCase)
                End If

                If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.RefreshAdminVisibility()
                End If
            ' Needs five fields; the new nickname is in field 4. An unknown status is ignored.
            Case "NICK"
                If parts.Length > 4 Then
                    If parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                        Session.CurrentNickName = parts(4)
                        Session.TrueNickName = parts(4)
                        MessageBox.Show(Me,
                                        "Your new nickname is " & parts(4) & ".",
                                        "Prodigy Service - Change Nickname",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    ElseIf parts(2).Equals("FAIL", StringComparison.CurrentCultureIgnoreCase) Then
                        Dim subReason As String = parts(4).ToUpperInvariant()
                        Dim failureMessage As String
                        Select Case subReason
                            Case "ALREADYEXISTS"
                                failureMessage = "The nickname you chose is already in use. Please choose another."
                            Case "REQUIREMENTS"
                                failureMessage = "Please choose a nickname between 3 and 12 letters or numbers."
                            Case Else
                                failureMessage = "The nickname could not be changed right now."
                        End Select

                        MessageBox.Show(Me,
                                        failureMessage,
                                        "Prodigy Service - ERROR",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                    End If
                End If
            ' The server states this client's nickname; a blank value leaves the current one in
            ' place.
            Case "IAM"
                If parts.Length > 4 AndAlso Not String.IsNullOrWhiteSpace(parts(4)) Then
                    Session.CurrentNickName = parts(4)
                    Session.TrueNickName = parts(4)
                End If
            ' Field 2 is "id,name" or just "name", field 3 is CITYSTATE or INTERESTS, and field 4
            ' is the value. Example: USER|GETINFO|42,bob|CITYSTATE|Here gives id 42 and name bob.
            ' An empty field 2 falls back to this user's nickname with id N/A.
            Case "GETINFO"
                If parts.Length > 4 Then
                    Dim memberId As String = "N/A"
                    Dim memberName As String = Session.CurrentNickName
                    Dim requestedInfo As String() = parts(2).Split(","c)

                    If requestedInfo.Length >= 2 Then
                        memberId = requestedInfo(0)
                        memberName = requestedInfo(1)
                    ElseIf requestedInfo.Length = 1 AndAlso requestedInfo(0).Length > 0 Then
                        memberName = requestedInfo(0)
                    End If

                    ' When the name is this user's, the session and the open options window are
                    ' updated. An open member-information window is refreshed only if it asked for
                    ' this same name, and the other field keeps its current label text.
                    If parts(3).Equals("CITYSTATE", StringComparison.CurrentCultureIgnoreCase) Then
                        If memberName.Equals(Session.CurrentNickName, StringComparison.CurrentCultureIgnoreCase) Then
                            Session.CityStateInfo = parts(4)
                            If WindowPointers.SetupOptions IsNot Nothing AndAlso Not WindowPointers.SetupOptions.IsDisposed Then
                                WindowPointers.SetupOptions.RefreshMemberInfoFields(Session.CityStateInfo, Session.InterestsInfo)
                            End If
                        End If

                        If WindowPointers.MemberInformation IsNot Nothing AndAlso Not WindowPointers.MemberInformation.IsDisposed AndAlso
                           WindowPointers.MemberInformation.RequestedMemberName.Equals(memberName, StringComparison.CurrentCultureIgnoreCase) Then
                            WindowPointers.MemberInformation.PopulateMemberInformationFields(memberName, memberId, parts(4), WindowPointers.MemberInformation.lbInterests.Text)
                        End If
                    ElseIf parts(3).Equals("INTERESTS", StringComparison.CurrentCultureIgnoreCase) Then
                        If memberName.Equals(Session.CurrentNickName, StringComparison.CurrentCultureIgnoreCase) Then
                            Session.InterestsInfo = parts(4)
                            If WindowPointers.SetupOptions IsNot Nothing AndAlso Not WindowPointers.SetupOptions.IsDisposed Then
                                WindowPointers.SetupOptions.RefreshMemberInfoFields(Session.CityStateInfo, Session.InterestsInfo)
                            End If
                        End If

                        If WindowPointers.MemberInformation IsNot Nothing AndAlso Not WindowPointers.MemberInformation.IsDisposed AndAlso
                           WindowPointers.MemberInformation.RequestedMemberName.Equals(memberName, StringComparison.CurrentCultureIgnoreCase) Then
                            WindowPointers.MemberInformation.PopulateMemberInformationFields(memberName, memberId, WindowPointers.MemberInformation.lblCityState.Text, parts(4))
                        End If
                    End If
                End If
            ' The options window is closed only after the server confirms the save, so a failed
            ' save leaves it open.
            Case "SETINFO"
                If parts.Length > 2 AndAlso parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                    If WindowPointers.SetupOptions IsNot Nothing AndAlso Not WindowPointers.SetupOptions.IsDisposed Then
                        WindowPointers.SetupOptions.Close()
                    End If
                End If
            ' The type is matched by substring, and BUG is checked before CHAT, so a type
            ' containing both counts as a bug report. Any other type gets the generic
            ' acknowledgement.
            Case "ALERT"
                If parts.Length > 3 AndAlso parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                    Dim alertType As String = parts(3).ToUpperInvariant()
                    Dim acknowledgement As String = "Your message has been received by the local rebuild service."

                    If alertType.Contains("BUG") Then
                        acknowledgement = "Your bug report has been received by the local rebuild service."
                    ElseIf alertType.Contains("CHAT") Then
                        acknowledgement = "Your chat alert has been received by the local rebuild service."
                    End If

                    MessageBox.Show(Me, acknowledgement, "Prodigy Service - Submission Received", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Field 1 picks the chat command. Most cases need five fields and do nothing when no chat
    ''' window is open.
    ''' </summary>
    Private Sub ParseChatMessage(parts As String())
        Select Case parts(1).ToUpperInvariant()
            ' Field 4 carries the area list. The session cache is updated first, and the area
            ' picker then rebuilds from it.
            Case "LISTOFAREAS"
                If parts.Length > 4 Then
                    Session.UpdateAreaListCache(parts(4))
                    If WindowPointers.AreaSelect IsNot Nothing AndAlso Not WindowPointers.AreaSelect.IsDisposed Then
                        WindowPointers.AreaSelect.UpdateAreaListFromSession()
                    End If
                End If
            ' Field 3 names the area and field 4 carries its rooms. The picker repopulates using
            ' the room type currently selected in it.
            Case "AREALIST"
                If parts.Length > 4 Then
                    Session.UpdateChatRoomsInArea(parts(3), parts(4))
                    If WindowPointers.AreaSelect IsNot Nothing AndAlso Not WindowPointers.AreaSelect.IsDisposed Then
                        WindowPointers.AreaSelect.PopulateRoomsForArea(parts(3), WindowPointers.AreaSelect.SelectedRoomType)
                    End If
                End If
            ' On success the session records the area and room, a chat window is created if
            ' needed, loaded and shown, and the area picker is closed. Failures map the reason in
            ' field 4 to a message.
            Case "JOIN"
                If parts.Length > 4 AndAlso parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                    Session.CurrentArea = parts(3)
                    Session.CurrentChatRoom = parts(4)
                    If WindowPointers.ChatWindow Is Nothing OrElse WindowPointers.ChatWindow.IsDisposed Then
                        WindowPointers.ChatWindow = New ChatWindow(Me, Session)
                    End If
                    WindowPointers.ChatWindow.ApplyJoinedRoom(parts(3), parts(4))
                    WindowPointers.ChatWindow.PrepareWindowForDisplay()
                    If Not WindowPointers.ChatWindow.Visible Then
                        WindowPointers.ChatWindow.Show(Me)
                    End If
                    WindowPointers.ChatWindow.BringToFront()
                    If WindowPointers.AreaSelect IsNot Nothing AndAlso Not WindowPointers.AreaSelect.IsDisposed Then
                        WindowPointers.AreaSelect.Close()
                    End If
                ElseIf parts.Length > 4 AndAlso parts(2).Equals("FAIL", StringComparison.CurrentCultureIgnoreCase) Then
                    Dim failReason As String = parts(4).ToUpperInvariant()
                    Dim failureMessage As String
                    Select Case failReason
                        Case "ENTRY"
                            failureMessage = "You entered an incorrect ENTRY password."
                        Case "FULL"
                            failureMessage = "That room is full right now."
                        Case "MISSING"
                            failureMessage = "That room is no longer available."
                        Case Else
                            failureMessage = "The room could not be joined right now."
                    End Select

                    MessageBox.Show(Me,
                                    failureMessage,
                                    "Prodigy Service - ERROR",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                End If
            ' Passes False for any status other than SUCCESS, including a message with only two
            ' fields.
            Case "TEXTAUTH"
                If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.HandleTextPasswordResult(parts.Length > 2 AndAlso parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase))
                End If
            Case "NAMES"
                If parts.Length > 4 AndAlso WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.ReplaceRoomMembers(parts(4))
                End If
            Case "FROM"
                If parts.Length > 4 AndAlso WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.ReceiveChatMessage(parts(2), parts(4))
                End If
            Case "NOTICE"
                If parts.Length > 4 AndAlso WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.ShowRoomNotice(parts(4))
                End If
            ' The member is added whether or not notices are on. The greeter line appears only
            ' when room-entry notifications are enabled. LEAVE below follows the same pattern.
            Case "ENTER"
                If parts.Length > 4 AndAlso WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.AddRoomMember(parts(2))
                    If Session.NotifyRoomEntry Then
                        WindowPointers.ChatWindow.ReceiveChatMessage("SYSTEM Greeter", parts(4))
                    End If
                End If
            Case "LEAVE"
                If parts.Length > 4 AndAlso WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
                    WindowPointers.ChatWindow.RemoveRoomMember(parts(2))
                    If Session.NotifyRoomDeparture Then
                        WindowPointers.ChatWindow.ReceiveChatMessage("SYSTEM Greeter", parts(4))
                    End If
                End If
            ' On success the room list for the area in field 3 is requested again, so the new room
            ' appears through the AREALIST case. Every non-SUCCESS status is treated as a failure.
            Case "CREATE"
                If parts.Length > 4 Then
                    If parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase) Then
                        DoSendToServer("CHAT|AREALIST|0|0|" & parts(3))
                        MessageBox.Show(Me,
                                        "Room " & parts(4) & " was created successfully.",
                                        "Prodigy Service - Create Room",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Information)
                    Else
                        Dim failureMessage As String = "The room could not be created."
                        If parts(4).Equals("ALREADYEXISTS", StringComparison.CurrentCultureIgnoreCase) Then
                            failureMessage = "A room with that name already exists in the selected area."
                        End If
                        MessageBox.Show(Me, failureMessage, "Prodigy Service - ERROR", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            ' AUTH or RATE in either field 3 or field 4 is reported in a dialog. Every other
            ' failure, and every success, goes to the chat window with the action and target.
            Case "MOD"
                If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed AndAlso parts.Length > 4 Then
                    Dim moderationSucceeded As Boolean = parts(2).Equals("SUCCESS", StringComparison.CurrentCultureIgnoreCase)
                    Dim moderationAction As String = parts(3)
                    Dim moderationTarget As String = parts(4)

                    If moderationSucceeded Then
                        WindowPointers.ChatWindow.HandleModerationResult(True, moderationAction, moderationTarget)
                    Else
                        If moderationTarget.Equals("AUTH", StringComparison.CurrentCultureIgnoreCase) OrElse
                           moderationAction.Equals("AUTH", StringComparison.CurrentCultureIgnoreCase) Then
                            MessageBox.Show(Me,
                                            "The server rejected that moderator command because this account does not have moderator rights.",
                                            "Prodigy Service - Moderator Tools",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Warning)
                        ElseIf moderationAction.Equals("RATE", StringComparison.CurrentCultureIgnoreCase) OrElse
                               moderationTarget.Equals("RATE", StringComparison.CurrentCultureIgnoreCase) Then
                            MessageBox.Show(Me,
                                            "The server rate-limited that moderator command. Please wait a moment and try again.",
                                            "Prodigy Service - Moderator Tools",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Information)
                        Else
                            WindowPointers.ChatWindow.HandleModerationResult(False, moderationAction, moderationTarget)
                        End If
                    End If
                End If
            ' Field 4 is shown exactly as the server sent it.
            Case "NOWRITE"
                If parts.Length > 4 Then
                    MessageBox.Show(Me, parts(4), "Prodigy Service - CHAT", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' An incoming message is always delivered to the IM center, which is created if needed, even
    ''' while it is hidden. The alert popup appears only when the center is not visible and the
    ''' alert preference is on; repeated messages update the same popup.
    ''' </summary>
    Private Sub ParseInstantMessage(parts As String())
        Select Case parts(1).ToUpperInvariant()
            Case "FROM"
                If parts.Length > 4 Then
                    If WindowPointers.IMCenter Is Nothing OrElse WindowPointers.IMCenter.IsDisposed Then
                        WindowPointers.IMCenter = New IMCenter(Me, Session)
                    End If

                    If WindowPointers.IMCenter IsNot Nothing AndAlso Not WindowPointers.IMCenter.IsDisposed Then
                        WindowPointers.IMCenter.ReceiveIncomingMessage(parts(2), parts(4))
                    End If

                    If WindowPointers.IMCenter Is Nothing OrElse WindowPointers.IMCenter.IsDisposed OrElse Not WindowPointers.IMCenter.Visible Then
                        If appPreferences.ShowInstantMessageAlert Then
                            If WindowPointers.IncomingInstantMessage Is Nothing OrElse WindowPointers.IncomingInstantMessage.IsDisposed Then
                                WindowPointers.IncomingInstantMessage = New IncomingInstantMessage(Me, Session)
                            End If

                            WindowPointers.IncomingInstantMessage.UpdateIncomingMessages(parts(2))
                            If Not WindowPointers.IncomingInstantMessage.Visible Then
                                WindowPointers.IncomingInstantMessage.Show(Me)
                            End If
                            WindowPointers.IncomingInstantMessage.BringToFront()
                        End If
                    End If
                End If
            Case "FAIL"
                If parts.Length > 4 Then
                    MessageBox.Show(Me, parts(4), "Prodigy Service - Instant Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Looks up the session's conversation by the trimmed name. It returns Nothing for blank input
    ''' or when no conversation exists; whether the lookup ignores case depends on how the session's
    ''' dictionary was built.
    ''' </summary>
    Public Function GetConversationPointer(conversationWith As String) As InstantMessageConversation
        If String.IsNullOrWhiteSpace(conversationWith) Then
            Return Nothing
        End If

        Dim conversation As InstantMessageConversation = Nothing
        If Session.InstantMessages.TryGetValue(conversationWith.Trim(), conversation) Then
            Return conversation
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Unauthenticated calls are sent to sign-on instead. The buddy list is reused while it is
    ''' alive.
    ''' </summary>
    Public Sub OpenBuddyList()
        If Not EnsureAuthenticatedForNavigation() Then
            Return
        End If

        If WindowPointers.BuddyListWindow Is Nothing OrElse WindowPointers.BuddyListWindow.IsDisposed Then
            WindowPointers.BuddyListWindow = New BuddyList(Me, Session)
        End If

        WindowPointers.BuddyListWindow.ShowNearTaskbar()
        TrackWindowActivity(WindowPointers.BuddyListWindow)
    End Sub

    ''' <summary>
    ''' Two gates apply: authentication first, then the Chat Options setting. A non-blank name also
    ''' fills the recipient field and selects that conversation.
    ''' </summary>
    Public Sub OpenInstantMessageCenter(Optional conversationWith As String = "")
        If Not EnsureAuthenticatedForNavigation() Then
            Return
        End If

        If Not Session.AllowInstantMessages Then
            MessageBox.Show(Me, "Instant messages are currently disabled in Chat Options.",
                            "Prodigy Service - CHAT",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Return
        End If

        If WindowPointers.IMCenter Is Nothing OrElse WindowPointers.IMCenter.IsDisposed Then
            WindowPointers.IMCenter = New IMCenter(Me, Session)
        End If

        WindowPointers.IMCenter.ShowNearBuddyListOrEdge()
        TrackWindowActivity(WindowPointers.IMCenter)
        If Not String.IsNullOrWhiteSpace(conversationWith) Then
            WindowPointers.IMCenter.SetSendTo(conversationWith)
            WindowPointers.IMCenter.SelectConversation(conversationWith)
        End If
    End Sub

    ''' <summary>
    ''' Reuses the live browser window, maximizes it and makes it the tracked window.
    ''' </summary>
    Public Sub OpenWebBrowserWindow()
        If Not EnsureAuthenticatedForNavigation() Then
            Return
        End If

        If WindowPointers.WebBrowserWindow Is Nothing OrElse WindowPointers.WebBrowserWindow.IsDisposed Then
            WindowPointers.WebBrowserWindow = New ProdigyWebBrowser(Me, Session)
        End If

        WindowPointers.WebBrowserWindow.WindowState = FormWindowState.Maximized
        WindowPointers.WebBrowserWindow.Show()
        WindowPointers.WebBrowserWindow.BringToFront()
        WindowPointers.WebBrowserWindow.Activate()
        TrackWindowActivity(WindowPointers.WebBrowserWindow)
    End Sub

    ''' <summary>
    ''' Same launcher-with-fallback sequence as CompleteSignIn, except that the launcher is also
    ''' recorded as the tracked window.
    ''' </summary>
    Private Sub ChatToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChatToolStripMenuItem.Click
        If Not EnsureAuthenticatedForNavigation() Then
            Return
        End If

        Try
            If WindowPointers.ChatLaunch Is Nothing OrElse WindowPointers.ChatLaunch.IsDisposed Then
                WindowPointers.ChatLaunch = New ChatLaunch(Me, Session)
            End If

            WindowPointers.ChatLaunch.WindowState = FormWindowState.Maximized
            WindowPointers.ChatLaunch.Show()
            WindowPointers.ChatLaunch.BringToFront()
            TrackWindowActivity(WindowPointers.ChatLaunch)
            Hide()
        Catch ex As Exception
            If WindowPointers.AreaSelect Is Nothing OrElse WindowPointers.AreaSelect.IsDisposed Then
                WindowPointers.AreaSelect = New AreaRoomSelect(Me, Session)
            End If

            WindowPointers.AreaSelect.Show(Me)
            WindowPointers.AreaSelect.BringToFront()
            MessageBox.Show(Me, "The chat launch screen failed, so the rebuild opened the room list instead." & ControlChars.CrLf &
                                 ControlChars.CrLf & ex.ToString(),
                                 "Prodigy Service - Chat Fallback",
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Warning)
        End Try
    End Sub
    ''' <summary>
    ''' Does not check authentication. CompleteSignIn enables this menu item, and log-off and failed
    ''' sign-in disable it.
    ''' </summary>
    Private Sub ChatOptionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChatOptionsToolStripMenuItem.Click
        If WindowPointers.SetupOptions Is Nothing OrElse WindowPointers.SetupOptions.IsDisposed Then
            WindowPointers.SetupOptions = New SetupOptions(Me, Session)
        End If

        WindowPointers.SetupOptions.Show(Me)
        WindowPointers.SetupOptions.BringToFront()
        TrackWindowActivity(WindowPointers.SetupOptions)
    End Sub

    Private Sub InstantMessageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InstantMessageToolStripMenuItem.Click
        OpenInstantMessageCenter()
    End Sub

    Private Sub WebToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles WebToolStripMenuItem.Click
        OpenWebBrowserWindow()
    End Sub

    Private Sub LogoffToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LogoffToolStripMenuItem.Click
        LogOffCurrentSession()
    End Sub

    ''' <summary>
    ''' Returns True only when signed in. Otherwise it opens sign-on as a side effect, and the
    ''' caller is expected to stop.
    ''' </summary>
    Private Function EnsureAuthenticatedForNavigation() As Boolean
        If authenticatedSession Then
            Return True
        End If

        OpenSignOn()
        Return False
    End Function

    ''' <summary>
    ''' Minimizing hides the form to the tray, except while shutdown is in progress.
    ''' </summary>
    Private Sub MainWindow_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Not shuttingDown AndAlso WindowState = FormWindowState.Minimized Then
            HideToTray()
        End If
    End Sub

    ''' <summary>
    ''' Sets the session's hidden flag, which RestoreFromTray clears again. The balloon shows for
    ''' 1500 ms and only once per run.
    ''' </summary>
    Private Sub HideToTray()
        NotifyIcon1.Visible = True
        Session.ClientHidden = True
        Hide()
        If Not trayBalloonShown Then
            NotifyIcon1.BalloonTipTitle = "ProdStar Service"
            NotifyIcon1.BalloonTipText = "ProdStar is still running in the system tray."
            NotifyIcon1.ShowBalloonTip(1500)
            trayBalloonShown = True
        End If
    End Sub

    ''' <summary>
    ''' Closes from the user, such as the title-bar button, are cancelled and turned into
    ''' hide-to-tray. Only an application-exit call, a Windows shutdown or Task Manager actually
    ''' close the form, besides ShutdownApplication, which sets shuttingDown first.
    ''' </summary>
    Private Sub MainWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If shuttingDown Then
            Return
        End If

        If e.CloseReason <> CloseReason.ApplicationExitCall AndAlso
           e.CloseReason <> CloseReason.WindowsShutDown AndAlso
           e.CloseReason <> CloseReason.TaskManagerClosing Then
            e.Cancel = True
            ' Resetting to Normal before hiding means the form does not come back minimized.
            WindowState = FormWindowState.Normal
            HideToTray()
        End If
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        RestoreFromTray()
    End Sub
    Private Sub TrayShowMenuItem_Click(sender As Object, e As EventArgs) Handles TrayShowMenuItem.Click
        RestoreFromTray()
    End Sub

    ''' <summary>
    ''' Restores first, so the buddy list (or the sign-on dialog, if not signed in) appears above a
    ''' visible window.
    ''' </summary>
    Private Sub TrayBuddyListMenuItem_Click(sender As Object, e As EventArgs)
        RestoreFromTray()
        OpenBuddyList()
    End Sub

    ''' <summary>
    ''' Shows this form directly instead of the preferred window, and makes it the tracked window.
    ''' </summary>
    Private Sub TrayHomeMenuItem_Click(sender As Object, e As EventArgs)
        Show()
        WindowState = FormWindowState.Maximized
        BringToFront()
        Activate()
        TrackWindowActivity(Me)
    End Sub

    ''' <summary>
    ''' Reuses the main Chat menu handler, including its sign-in gate and fallback.
    ''' </summary>
    Private Sub TrayChatMenuItem_Click(sender As Object, e As EventArgs)
        RestoreFromTray()
        ChatToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Three cases: an existing chat window is switched to the small layout and shown; otherwise,
    ''' if the session remembers a room, a new small window reopens it; otherwise the normal chat
    ''' launch path runs.
    ''' </summary>
    Private Sub TrayMiniChatMenuItem_Click(sender As Object, e As EventArgs)
        RestoreFromTray()
        If WindowPointers.ChatWindow IsNot Nothing AndAlso Not WindowPointers.ChatWindow.IsDisposed Then
            Session.UseLargeChatWindow = False
            WindowPointers.ChatWindow.PrepareWindowForDisplay()
            ShowTrackedWindow(WindowPointers.ChatWindow)
        ElseIf Not String.IsNullOrWhiteSpace(Session.CurrentChatRoom) Then
            Session.UseLargeChatWindow = False
            WindowPointers.ChatWindow = New ChatWindow(Me, Session)
            WindowPointers.ChatWindow.OpenRoom(Session.CurrentArea, Session.CurrentChatRoom)
            WindowPointers.ChatWindow.PrepareWindowForDisplay()
            WindowPointers.ChatWindow.Show(Me)
            ShowTrackedWindow(WindowPointers.ChatWindow)
        Else
            ChatToolStripMenuItem_Click(sender, e)
        End If
    End Sub

    Private Sub TrayEmailMenuItem_Click(sender As Object, e As EventArgs)
        MessageBox.Show(Me,
                        "E-mail is not wired yet in the rebuild.",
                        "PRODSTAR® service - E-mail",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
    End Sub

    Private Sub TrayWebMenuItem_Click(sender As Object, e As EventArgs)
        RestoreFromTray()
        OpenWebBrowserWindow()
    End Sub

    Private Sub TrayBbsMenuItem_Click(sender As Object, e As EventArgs)
        MessageBox.Show(Me,
                        "BBs is not wired yet in the rebuild.",
                        "PRODSTAR® service - BBs",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Restores the client and opens the options window, reusing it while it is alive.
    ''' </summary>
    Private Sub TraySettingsMenuItem_Click(sender As Object, e As EventArgs) Handles TraySettingsMenuItem.Click
        RestoreFromTray()
        If WindowPointers.SetupOptions Is Nothing OrElse WindowPointers.SetupOptions.IsDisposed Then
            WindowPointers.SetupOptions = New SetupOptions(Me, Session)
        End If
        WindowPointers.SetupOptions.Show(Me)
        WindowPointers.SetupOptions.BringToFront()
    End Sub

    Private Sub TrayQuitMenuItem_Click(sender As Object, e As EventArgs) Handles TrayQuitMenuItem.Click
        ShutdownApplication()
    End Sub

    ''' <summary>
    ''' Sign Off in the tray ends the whole application, like Quit and Exit, rather than logging
    ''' off.
    ''' </summary>
    Private Sub TraySignOffMenuItem_Click(sender As Object, e As EventArgs)
        ShutdownApplication()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ShutdownApplication()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Using aboutDialog As New About()
            aboutDialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the dialogs use the given owner. Every early Return still goes
    ''' through Finally, which clears the guard. Unreachable servers, missing manifests and "already
    ''' current" each get their own message.
    ''' </summary>
    Public Async Function CheckForUpdatesInteractiveAsync(owner As IWin32Window) As Task
        If updateCheckInProgress Then
            Return
        End If

        updateCheckInProgress = True

        Dim updateInfo As ClientUpdateInfo = Nothing

        Try
            Try
                ' Only errors from the check itself are caught here. Errors in the later steps
                ' pass through to the caller after the guard is cleared.
                updateInfo = Await UpdateService.CheckForUpdatesAsync()
            Catch ex As Exception
                MessageBox.Show(owner,
                                "The update server could not be reached right now." & ControlChars.CrLf & ControlChars.CrLf &
                                ex.Message,
                                "Prodigy Service - Update",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                Return
            End Try

            Dim currentVersion As Version = UpdateService.GetCurrentVersion()
            If updateInfo Is Nothing OrElse updateInfo.LatestVersion Is Nothing Then
                MessageBox.Show(owner,
                                "The update server did not return a valid release manifest." & ControlChars.CrLf & ControlChars.CrLf &
                                "Current version: " & currentVersion.ToString(),
                                "Prodigy Service - Update",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Return
            End If

            If Not updateInfo.UpdateAvailable Then
                MessageBox.Show(owner,
                                "You already have the latest version." & ControlChars.CrLf & ControlChars.CrLf &
                                "Current version: " & currentVersion.ToString(),
                                "Prodigy Service - Update",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Return
            End If

            Dim promptText As String = "A newer version of Prodigy Communicator is available." & ControlChars.CrLf & ControlChars.CrLf &
                                       "Current version: " & updateInfo.CurrentVersion.ToString() & ControlChars.CrLf &
                                       "Latest version: " & updateInfo.LatestVersionText

            If Not String.IsNullOrWhiteSpace(updateInfo.ReleaseNotes) Then
                promptText &= ControlChars.CrLf & ControlChars.CrLf & updateInfo.ReleaseNotes
            End If

            Dim response = MessageBox.Show(owner,
                                           promptText & ControlChars.CrLf & ControlChars.CrLf & "Download and launch the installer now?",
                                           "Prodigy Service - Update Available",
                                           MessageBoxButtons.YesNo,
                                           MessageBoxIcon.Information)

            If response <> DialogResult.Yes Then
                Return
            End If

            ' The download and launch run on a worker thread so the UI stays responsive. A blank
            ' result means success, and any other text is shown as the error.
            Dim updateError As String = Await Task.Run(Function() UpdateService.DownloadAndLaunchInstaller(updateInfo))
            If String.IsNullOrWhiteSpace(updateError) Then
                MessageBox.Show(owner,
                                "The latest installer has been downloaded and launched." & ControlChars.CrLf & ControlChars.CrLf &
                                "Close Prodigy before finishing the upgrade if the installer asks.",
                                "Prodigy Service - Update",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            Else
                MessageBox.Show(owner,
                                updateError,
                                "Prodigy Service - Update",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End If
        Finally
            updateCheckInProgress = False
        End Try
    End Function

    ''' <summary>
    ''' Async Sub is needed to await inside a Click event handler.
    ''' </summary>
    Private Async Sub CheckForUpdatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click
        Await CheckForUpdatesInteractiveAsync(Me)
    End Sub

End Class
