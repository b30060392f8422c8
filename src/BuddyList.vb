' Shows the session's buddies in a top-most window under Online and Offline headers, and lets the
' user add, remove or message them through the session and the main window. RefreshBuddyList
' rebuilds the owner-drawn list from the session each time and carries the selected screen name
' across the rebuild. The window goes to a location remembered in the session or, the first time,
' to a spot above the bottom taskbar. The taskbar's top and height come from the shell tray window
' first, then the app-bar API, then the working area. Each user move saves the location and
' restarts a short timer, whose tick snaps the window to nearby screen edges, and closing by the
' user only hides the form.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class BuddyList

    ''' <summary>
    ''' Owner passed to Show, and the target for opening conversations and reporting activation.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    ''' <summary>
    ''' Supplies buddy names, online state, the remembered location and the extra lift above the
    ''' taskbar, and receives saved locations.
    ''' </summary>
    Private ReadOnly CurrentSession As UserSession
    ''' <summary>
    ''' Message number passed to SHAppBarMessage to ask for the taskbar rectangle.
    ''' </summary>
    Private Const ABM_GETTASKBARPOS As Integer = 5
    ''' <summary>
    ''' A window edge within 28 pixels of a screen edge or of the dock line is pulled onto it.
    ''' </summary>
    Private Const SnapDistance As Integer = 28
    ''' <summary>
    ''' Gap kept above the working-area bottom when the taskbar runs the full screen height.
    ''' </summary>
    Private Const EdgeMargin As Integer = 8
    ''' <summary>
    ''' Lets the window sit up to 7 pixels past the screen's right edge when clamping and snapping.
    ''' </summary>
    Private Const RightEdgeOverlap As Integer = 7
    ''' <summary>
    ''' True while SnapToScreenEdges moves the window, so BuddyList_Move ignores that move and does
    ''' not restart the timer.
    ''' </summary>
    Private isAdjustingPosition As Boolean

    ''' <summary>
    ''' One list row. A divider has an empty ScreenName, and GetSelectedBuddyName never returns a
    ''' divider's name.
    ''' </summary>
    Private Class BuddyListEntry
        Public Property DisplayText As String
        Public Property ScreenName As String
        Public Property IsDivider As Boolean
        Public Property IsOnline As Boolean

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' Win32 rectangle layout, filled by GetWindowRect and embedded in APPBARDATA.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Win32 layout for SHAppBarMessage. cbSize must hold the structure's size before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure APPBARDATA
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure

    <DllImport("shell32.dll")>
    Private Shared Function SHAppBarMessage(ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    ''' <summary>
    ''' Builds the controls only. Filling and placement wait for Load or ShowNearTaskbar.
    ''' </summary>
    Public Sub New(ByVal mainwindow As MainWindow, ByVal thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeBuddyList()
    End Sub

    Private Sub InitializeBuddyList()
        Me.SuspendLayout()

        ' With scaling off, every pixel coordinate below is used exactly as written.
        Me.AutoScaleMode = AutoScaleMode.None
        Me.BackColor = Color.White
        Me.ClientSize = New Size(214, 336)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.Text = "Buddy List"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")
        Me.TopMost = True

        ' Each Move restarts this timer, so a snap happens only after dragging has paused for 140
        ' ms.
        snapTimer.Interval = 140
        AddHandler snapTimer.Tick, AddressOf SnapTimer_Tick

        ThemeHelper.ApplyReadableLegacyTheme(Me)

        titleLabel.AutoSize = False
        titleLabel.Location = New Point(10, 8)
        titleLabel.Size = New Size(194, 20)
        titleLabel.BackColor = Color.White
        titleLabel.ForeColor = Color.Black
        titleLabel.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)
        titleLabel.Text = "PRODSTAR® Buddy List"

        buddyHost.Location = New Point(10, 31)
        buddyHost.Size = New Size(194, 234)
        ' The one-pixel padding leaves a ring around the docked list where DrawBlackOutline paints
        ' the border.
        buddyHost.Padding = New Padding(1)
        buddyHost.BackColor = Color.White
        AddHandler buddyHost.Paint, AddressOf DrawBlackOutline

        buddyListBox.BorderStyle = BorderStyle.None
        buddyListBox.Dock = DockStyle.Fill
        buddyListBox.BackColor = Color.White
        buddyListBox.ForeColor = Color.Black
        ' Owner drawing hands every row to BuddyListBox_DrawItem, and turning off integral height
        ' lets the list fill the host exactly.
        buddyListBox.DrawMode = DrawMode.OwnerDrawFixed
        buddyListBox.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular)
        buddyListBox.IntegralHeight = False
        AddHandler buddyListBox.DoubleClick, AddressOf BuddyListBox_DoubleClick
        AddHandler buddyListBox.DrawItem, AddressOf BuddyListBox_DrawItem
        buddyHost.Controls.Add(buddyListBox)

        addButton.Location = New Point(10, 272)
        addButton.Size = New Size(92, 28)
        addButton.Text = "Add Buddy"
        addButton.UseVisualStyleBackColor = True

        imButton.Location = New Point(112, 272)
        imButton.Size = New Size(92, 28)
        imButton.Text = "Instant Msg"
        imButton.UseVisualStyleBackColor = True

        removeButton.Location = New Point(10, 304)
        removeButton.Size = New Size(92, 28)
        removeButton.Text = "Remove"
        removeButton.UseVisualStyleBackColor = True

        closeButton.Location = New Point(112, 304)
        closeButton.Size = New Size(92, 28)
        closeButton.Text = "Close"
        closeButton.UseVisualStyleBackColor = True

        AddHandler addButton.Click, AddressOf AddButton_Click
        AddHandler imButton.Click, AddressOf ImButton_Click
        AddHandler removeButton.Click, AddressOf RemoveButton_Click
        AddHandler closeButton.Click, AddressOf CloseButton_Click

        Me.Controls.Add(titleLabel)
        Me.Controls.Add(buddyHost)
        Me.Controls.Add(addButton)
        Me.Controls.Add(imButton)
        Me.Controls.Add(removeButton)
        Me.Controls.Add(closeButton)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Fills and places the window before it first appears.
    ''' </summary>
    Private Sub BuddyList_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        ThemeHelper.MakeListBoxReadable(buddyListBox)
        RefreshBuddyList()
        PositionBuddyList()
    End Sub

    ''' <summary>
    ''' Refreshes and repositions on every call, but shows with the owner only when hidden, then
    ''' raises and activates the window.
    ''' </summary>
    Public Sub ShowNearTaskbar()
        RefreshBuddyList()
        PositionBuddyList()

        If Not Me.Visible Then
            Me.Show(TheMainWindow)
        End If

        WindowZOrderHelper.ForceAboveTaskbar(Me)
        Me.BringToFront()
        Me.Activate()
    End Sub

    ''' <summary>
    ''' Saves the selected name before clearing, because clearing loses the selection. Both headers
    ''' are always added, even for an empty group. Names sort case-insensitively in the current
    ''' culture. For example, if "bob" was selected and has gone offline, his new row under Offline
    ''' is selected again. If no row matches, the first buddy row is selected.
    ''' </summary>
    Public Sub RefreshBuddyList()
        Dim selectedBuddyName As String = GetSelectedBuddyName()
        Dim nextSelectedIndex As Integer = -1

        buddyListBox.BeginUpdate()
        buddyListBox.Items.Clear()

        Dim onlineBuddies As List(Of String) = CurrentSession.BuddyList.
            Where(Function(entry) CurrentSession.IsMemberOnline(entry)).
            OrderBy(Function(entry) entry, StringComparer.CurrentCultureIgnoreCase).
            ToList()
        Dim offlineBuddies As List(Of String) = CurrentSession.BuddyList.
            Where(Function(entry) Not CurrentSession.IsMemberOnline(entry)).
            OrderBy(Function(entry) entry, StringComparer.CurrentCultureIgnoreCase).
            ToList()

        AddDivider("Online")
        For Each onlineBuddy In onlineBuddies
            AddBuddyEntry(onlineBuddy, True, selectedBuddyName, nextSelectedIndex)
        Next

        AddDivider("Offline")
        For Each offlineBuddy In offlineBuddies
            AddBuddyEntry(offlineBuddy, False, selectedBuddyName, nextSelectedIndex)
        Next

        buddyListBox.EndUpdate()

        If nextSelectedIndex > -1 Then
            buddyListBox.SelectedIndex = nextSelectedIndex
        Else
            SelectFirstBuddy()
        End If
    End Sub

    Private Sub AddDivider(ByVal caption As String)
        buddyListBox.Items.Add(New BuddyListEntry() With
            {
                .DisplayText = caption,
                .ScreenName = String.Empty,
                .IsDivider = True,
                .IsOnline = False
            })
    End Sub

    Private Sub AddBuddyEntry(ByVal buddyName As String, ByVal isOnline As Boolean, ByVal selectedBuddyName As String, ByRef nextSelectedIndex As Integer)
        Dim entry As BuddyListEntry = New BuddyListEntry() With
            {
                .DisplayText = buddyName,
                .ScreenName = buddyName,
                .IsDivider = False,
                .IsOnline = isOnline
            }

        buddyListBox.Items.Add(entry)

        ' Only the first case-insensitive match is kept, so "Bob" and "bob" both select the
        ' earlier row.
        If nextSelectedIndex = -1 AndAlso selectedBuddyName.Equals(buddyName, StringComparison.CurrentCultureIgnoreCase) Then
            nextSelectedIndex = buddyListBox.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' If the list holds only the two headers, nothing gets selected.
    ''' </summary>
    Private Sub SelectFirstBuddy()
        For index = 0 To buddyListBox.Items.Count - 1
            Dim entry As BuddyListEntry = TryCast(buddyListBox.Items(index), BuddyListEntry)
            If entry IsNot Nothing AndAlso Not entry.IsDivider Then
                buddyListBox.SelectedIndex = index
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string for no selection or a header row. Callers test Length = 0 to do
    ''' nothing.
    ''' </summary>
    Private Function GetSelectedBuddyName() As String
        Dim entry As BuddyListEntry = TryCast(buddyListBox.SelectedItem, BuddyListEntry)
        If entry Is Nothing OrElse entry.IsDivider Then
            Return String.Empty
        End If

        Return entry.ScreenName
    End Function

    ''' <summary>
    ''' A remembered location is only clamped, not saved again. The computed spot is saved, so later
    ''' calls reuse it.
    ''' </summary>
    Private Sub PositionBuddyList()
        If CurrentSession.BuddyListHasRememberedLocation Then
            Me.Location = ClampToScreen(CurrentSession.BuddyListRememberedLocation)
            Exit Sub
        End If

        PositionAboveTaskbar()
        SaveCurrentLocation()
    End Sub

    ''' <summary>
    ''' Uses the screen under the cursor and sets X 10 pixels inside the smaller of the working-area
    ''' and screen right edges. For example, with a 1080-high screen, a 40-pixel taskbar at 1040, a
    ''' lift of 0 and a form 365 high: the distance is max(10, 40) = 40, so Y = 1040 − 365 − 40 =
    ''' 635. A negative lift counts as 0, and Y stays at least 10 below the screen top.
    ''' </summary>
    Private Sub PositionAboveTaskbar()
        Dim targetScreen As Screen = Screen.FromPoint(Cursor.Position)
        Dim taskbarHeight As Integer = GetBottomTaskbarHeight(targetScreen)
        Dim taskbarTop As Integer = GetBottomTaskbarTop(targetScreen)

        ' Same side-docked taskbar case as in GetBottomDockY. Its height is the full screen's, so
        ' it adds no gap.
        If taskbarTop <= targetScreen.Bounds.Top Then
            taskbarTop = targetScreen.WorkingArea.Bottom
            taskbarHeight = 0
        End If

        Dim xPos As Integer = Math.Min(targetScreen.WorkingArea.Right - Me.Width - 10,
                                       targetScreen.Bounds.Right - Me.Width - 10)
        Dim liftedDockDistance = Math.Max(10, taskbarHeight + Math.Max(0, CurrentSession.BuddyListAdditionalLift))
        Dim yPos As Integer = taskbarTop - Me.Height - liftedDockDistance
        Me.Location = New Point(xPos, Math.Max(targetScreen.Bounds.Top + 10,
                                               yPos))
    End Sub

    ''' <summary>
    ''' Picks the screen holding the requested window's centre, then limits X to the left edge
    ''' through right − width + 7. It limits Y to the top through the dock line, so the window can
    ''' never sit lower than its docked position.
    ''' </summary>
    Private Function ClampToScreen(ByVal requestedLocation As Point) As Point
        Dim targetScreen As Screen = Screen.FromPoint(New Point(requestedLocation.X + (Me.Width \ 2),
                                                                requestedLocation.Y + (Me.Height \ 2)))
        Dim minX As Integer = targetScreen.Bounds.Left
        Dim maxX As Integer = targetScreen.Bounds.Right - Me.Width + RightEdgeOverlap
        Dim minY As Integer = targetScreen.Bounds.Top
        Dim maxY As Integer = GetBottomDockY(targetScreen)

        Return New Point(Math.Max(minX, Math.Min(maxX, requestedLocation.X)),
                         Math.Max(minY, Math.Min(maxY, requestedLocation.Y)))
    End Function

    ''' <summary>
    ''' Applies the same lift rule as PositionAboveTaskbar but keeps 8 pixels below the screen top.
    ''' A taskbar top at or above the screen top means one spanning the full height, so the
    ''' working-area bottom is used instead.
    ''' </summary>
    Private Function GetBottomDockY(ByVal targetScreen As Screen) As Integer
        Dim taskbarTop As Integer = GetBottomTaskbarTop(targetScreen)

        If taskbarTop <= targetScreen.Bounds.Top Then
            Return targetScreen.WorkingArea.Bottom - Me.Height - EdgeMargin
        End If

        Dim liftedDockDistance = Math.Max(10, GetBottomTaskbarHeight(targetScreen) + Math.Max(0, CurrentSession.BuddyListAdditionalLift))
        Return Math.Max(targetScreen.Bounds.Top + EdgeMargin, taskbarTop - Me.Height - liftedDockDistance)
    End Function

    ''' <summary>
    ''' Snaps each axis on its own, testing the left or top edge before the far edge. For example,
    ''' Left = 20 snaps to 0. The result is then clamped, which also pulls back a window dragged out
    ''' of range, and saved.
    ''' </summary>
    Private Sub SnapToScreenEdges()
        isAdjustingPosition = True

        Dim targetScreen As Screen = Screen.FromPoint(New Point(Me.Left + (Me.Width \ 2), Me.Top + (Me.Height \ 2)))
        Dim snappedX As Integer = Me.Left
        Dim snappedY As Integer = Me.Top
        Dim minX As Integer = targetScreen.Bounds.Left
        Dim maxX As Integer = targetScreen.Bounds.Right - Me.Width + RightEdgeOverlap
        Dim minY As Integer = targetScreen.Bounds.Top
        Dim maxY As Integer = GetBottomDockY(targetScreen)

        If Math.Abs(Me.Left - minX) <= SnapDistance Then
            snappedX = minX
        ElseIf Math.Abs(Me.Left - maxX) <= SnapDistance Then
            snappedX = maxX
        End If

        If Math.Abs(Me.Top - minY) <= SnapDistance Then
            snappedY = minY
        ElseIf Math.Abs(Me.Top - maxY) <= SnapDistance Then
            snappedY = maxY
        End If

        Me.Location = ClampToScreen(New Point(snappedX, snappedY))
        SaveCurrentLocation()
        isAdjustingPosition = False
    End Sub

    Private Sub SaveCurrentLocation()
        CurrentSession.BuddyListRememberedLocation = Me.Location
        CurrentSession.BuddyListHasRememberedLocation = True
    End Sub

    ''' <summary>
    ''' Tries the shell window, then the app-bar query, then the working-area bottom.
    ''' </summary>
    Private Function GetBottomTaskbarTop(ByVal targetScreen As Screen) As Integer
        Dim shellBounds As Rectangle = GetShellTaskbarBounds(targetScreen)
        If Not shellBounds.IsEmpty Then
            Return shellBounds.Top
        End If

        Dim appBarBounds As Rectangle = GetAppBarBounds(targetScreen)
        If Not appBarBounds.IsEmpty Then
            Return appBarBounds.Top
        End If

        Return targetScreen.WorkingArea.Bottom
    End Function

    ''' <summary>
    ''' Uses the same sources in the same order. The last fallback is the gap between the screen
    ''' bottom and the working-area bottom, never below 0.
    ''' </summary>
    Private Function GetBottomTaskbarHeight(ByVal targetScreen As Screen) As Integer
        Dim shellBounds As Rectangle = GetShellTaskbarBounds(targetScreen)
        If Not shellBounds.IsEmpty Then
            Return shellBounds.Height
        End If

        Dim appBarBounds As Rectangle = GetAppBarBounds(targetScreen)
        If Not appBarBounds.IsEmpty Then
            Return appBarBounds.Height
        End If

        Return Math.Max(0, targetScreen.Bounds.Bottom - targetScreen.WorkingArea.Bottom)
    End Function

    ''' <summary>
    ''' Accepts the tray window only if it is non-empty, ends at this screen's bottom and overlaps
    ''' the screen horizontally. A full-height side taskbar passes with its top at the screen top,
    ''' which callers handle separately.
    ''' </summary>
    Private Function GetShellTaskbarBounds(ByVal targetScreen As Screen) As Rectangle
        Dim taskbarHandle As IntPtr = FindWindow("Shell_TrayWnd", Nothing)
        Dim taskbarRect As RECT

        If taskbarHandle <> IntPtr.Zero AndAlso GetWindowRect(taskbarHandle, taskbarRect) Then
            Dim bounds = Rectangle.FromLTRB(taskbarRect.Left, taskbarRect.Top, taskbarRect.Right, taskbarRect.Bottom)

            If bounds.Height > 0 AndAlso bounds.Width > 0 _
               AndAlso bounds.Bottom = targetScreen.Bounds.Bottom _
               AndAlso bounds.Right > targetScreen.Bounds.Left _
               AndAlso bounds.Left < targetScreen.Bounds.Right Then
                Return bounds
            End If
        End If

        Return Rectangle.Empty
    End Function

    ''' <summary>
    ''' A zero result from SHAppBarMessage means the query failed. Otherwise it applies the same
    ''' bottom-edge and overlap test as GetShellTaskbarBounds.
    ''' </summary>
    Private Function GetAppBarBounds(ByVal targetScreen As Screen) As Rectangle
        Dim appBarData As APPBARDATA = Nothing
        appBarData.cbSize = Marshal.SizeOf(GetType(APPBARDATA))

        If SHAppBarMessage(ABM_GETTASKBARPOS, appBarData) = IntPtr.Zero Then
            Return Rectangle.Empty
        End If

        Dim bounds = Rectangle.FromLTRB(appBarData.rc.Left, appBarData.rc.Top, appBarData.rc.Right, appBarData.rc.Bottom)
        If bounds.Height <= 0 OrElse bounds.Width <= 0 Then
            Return Rectangle.Empty
        End If

        If bounds.Bottom <> targetScreen.Bounds.Bottom _
           OrElse bounds.Right <= targetScreen.Bounds.Left _
           OrElse bounds.Left >= targetScreen.Bounds.Right Then
            Return Rectangle.Empty
        End If

        Return bounds
    End Function

    ''' <summary>
    ''' Paints a one-pixel black frame inside the host's padding around the list.
    ''' </summary>
    Private Sub DrawBlackOutline(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim host As Panel = DirectCast(sender, Panel)
        ControlPaint.DrawBorder(e.Graphics, host.ClientRectangle, Color.Black, ButtonBorderStyle.Solid)
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Cancelling the input box gives an empty string, which is ignored like a blank entry.
        Dim screenName As String = InputBox("Enter the screen name to add to your buddy list.", "Add Buddy").Trim()
        If screenName.Length = 0 Then Exit Sub

        ' A rejected name raises an alert and leaves the list as it was.
        If Not CurrentSession.TryAddBuddy(screenName) Then
            ShowMemberUnavailableAlert(screenName)
            Exit Sub
        End If

        RefreshBuddyList()
    End Sub

    Private Sub ImButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        OpenSelectedBuddyConversation()
    End Sub

    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim screenName As String = GetSelectedBuddyName()
        If screenName.Length = 0 Then Exit Sub

        CurrentSession.RemoveBuddy(screenName)
        RefreshBuddyList()
    End Sub

    ''' <summary>
    ''' Only hides, so ShowNearTaskbar can reuse the same form.
    ''' </summary>
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Hide()
    End Sub

    Private Sub BuddyListBox_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        OpenSelectedBuddyConversation()
    End Sub

    Private Sub OpenSelectedBuddyConversation()
        Dim screenName As String = GetSelectedBuddyName()
        If screenName.Length = 0 Then Exit Sub

        TheMainWindow.OpenInstantMessageCenter(screenName)
    End Sub

    Private Sub ShowMemberUnavailableAlert(ByVal memberName As String)
        MessageBox.Show(Me, memberName & " Member is Unavailable", "PRODSTAR® service - ALERT", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub BuddyListBox_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        ' Paints the background before the index check, so calls with index −1 still clear the
        ' area.
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= buddyListBox.Items.Count Then Exit Sub

        Dim entry As BuddyListEntry = TryCast(buddyListBox.Items(e.Index), BuddyListEntry)
        If entry Is Nothing Then Exit Sub

        ' A header row draws a rule across its middle, blanks a 52-pixel strip starting 6 pixels
        ' in, and writes the caption in bold over that strip, so the line appears broken by the
        ' label.
        If entry.IsDivider Then
            Using linePen As New Pen(Color.Black)
                Dim lineY As Integer = e.Bounds.Top + (e.Bounds.Height \ 2)
                e.Graphics.DrawLine(linePen, e.Bounds.Left + 4, lineY, e.Bounds.Right - 4, lineY)
            End Using

            Dim headerSize As New Size(52, e.Bounds.Height)
            Dim headerRect As New Rectangle(e.Bounds.Left + 6, e.Bounds.Top, headerSize.Width, headerSize.Height)
            Using maskBrush As New SolidBrush(Color.White)
                e.Graphics.FillRectangle(maskBrush, headerRect)
            End Using

            Using headerFont As New Font(buddyListBox.Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics,
                                      entry.DisplayText,
                                      headerFont,
                                      headerRect,
                                      Color.Black,
                                      TextFormatFlags.VerticalCenter)
            End Using
            Exit Sub
        End If

        ' Offline buddies are drawn in dim gray, online ones in black, and the focus rectangle
        ' appears only when the row has focus.
        Dim textColor As Color = If(entry.IsOnline, Color.Black, Color.DimGray)
        TextRenderer.DrawText(e.Graphics,
                              entry.DisplayText,
                              buddyListBox.Font,
                              e.Bounds,
                              textColor,
                              TextFormatFlags.VerticalCenter)

        If (e.State And DrawItemState.Focus) = DrawItemState.Focus Then
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Restores the above-taskbar z-order on every activation and reports the window to the owner.
    ''' </summary>
    Private Sub BuddyList_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        WindowZOrderHelper.ForceAboveTaskbar(Me)
        TheMainWindow.TrackWindowActivity(Me)
    End Sub

    Private Sub BuddyList_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' A user close is cancelled, the location saved and the form hidden. Any other close
        ' reason goes ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            SaveCurrentLocation()
            Me.Hide()
        End If
    End Sub

    Private Sub BuddyList_Move(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Move
        ' Moves while hidden or during a snap are ignored. Saving on each move keeps the last
        ' position even if the timer never fires.
        If Not Me.Visible OrElse isAdjustingPosition Then Exit Sub

        SaveCurrentLocation()
        snapTimer.Stop()
        snapTimer.Start()
    End Sub

    Private Sub SnapTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Stopping first makes the snap run once per pause.
        snapTimer.Stop()
        SnapToScreenEdges()
    End Sub
End Class
