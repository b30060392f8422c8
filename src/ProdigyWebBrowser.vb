' A Windows Forms browser window that reads a list of archived pages.prodigy.com captures from a
' JSON file and shows them in a WebBrowser control with old-style chrome around it. The
' constructor builds the menus, toolbar and two address combo boxes, loads the capture list into
' `pages`, and then colours the surface. The first time the window is shown it maximizes and opens
' a random capture. Every navigation path (random page, HotList picker, typed URL, Enter in the
' title box) passes through `NavigateToEntry` or `NavigateToTypedUrl`. Browser events then refresh
' the status text, the most-recent-first history lists and the Back/Forward/Stop buttons. When the
' user closes the window it is hidden rather than disposed, unless the application or Windows is
' exiting.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Web.Script.Serialization
Public Class ProdigyWebBrowser
    ''' <summary>
    ''' One record from the JSON list. `JavaScriptSerializer` fills these properties by matching
    ''' JSON keys to property names, so the lower-case, underscored names must stay as they are.
    ''' Only `original_url`, `timestamp` and `archive_url` are read in this file.
    ''' </summary>
    Private Class WaybackPageEntry
        Public Property index As Integer
        Public Property timestamp As String
        Public Property original_url As String
        Public Property archive_url As String
        Public Property archive_url_as_found As String

        ''' <summary>
        ''' Text the picker list shows for each entry, because the list's `DisplayMember` names this
        ''' property. For example, original_url "A" and timestamp "T" give "A  [T]", with two spaces
        ''' before the bracket.
        ''' </summary>
        Public ReadOnly Property DisplayText As String
            Get
                Return Me.original_url & "  [" & Me.timestamp & "]"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Modal dialog that lets the user filter the loaded captures by text and pick one. The caller
    ''' reads `SelectedEntry` only after `ShowDialog` returns OK.
    ''' </summary>
    Private Class WaybackPagePickerForm
        Inherits Form

        ''' <summary>
        ''' The same list instance the browser window holds. The picker only reads it, and every
        ''' filter pass rebuilds the visible list from it.
        ''' </summary>
        Private ReadOnly allPages As List(Of WaybackPageEntry)
        Private ReadOnly searchBox As TextBox
        Private ReadOnly resultsList As ListBox
        Private ReadOnly openButton As Button
        Private ReadOnly closeButton As Button

        ''' <summary>
        ''' Set only by `OpenSelection`. It stays Nothing when the dialog is cancelled.
        ''' </summary>
        Public Property SelectedEntry As WaybackPageEntry

        Public Sub New(ByVal entries As List(Of WaybackPageEntry), ByVal currentArchiveUrl As String)
            Me.allPages = entries
            Me.searchBox = New TextBox()
            Me.resultsList = New ListBox()
            Me.openButton = New Button()
            Me.closeButton = New Button()

            ' Scaling is off so the hard-coded pixel positions here and in the resize handler stay
            ' consistent with each other.
            Me.AutoScaleMode = AutoScaleMode.None
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
            Me.StartPosition = FormStartPosition.CenterParent
            Me.MinimumSize = New Size(600, 420)
            Me.Size = New Size(760, 520)
            Me.Text = "PRODIGY ® HotList"

            Dim searchLabel As New Label() With {
                .AutoSize = True,
                .Location = New Point(12, 14),
                .Text = "Select an archived pages.prodigy.com capture:"
            }
            Me.Controls.Add(searchLabel)

            Me.searchBox.Location = New Point(12, 40)
            Me.searchBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            ' 24 leaves a 12-pixel margin on each side, matching the left edge at x = 12.
            Me.searchBox.Width = Me.ClientSize.Width - 24
            Me.Controls.Add(Me.searchBox)

            Me.resultsList.Location = New Point(12, 72)
            Me.resultsList.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            ' The list starts at y = 72. Subtracting 128 from the height leaves 56 pixels under it
            ' for the 28-pixel buttons, which sit 42 pixels above the bottom edge.
            Me.resultsList.Size = New Size(Me.ClientSize.Width - 24, Me.ClientSize.Height - 128)
            Me.resultsList.DisplayMember = "DisplayText"
            Me.Controls.Add(Me.resultsList)

            Me.openButton.Text = "Open"
            Me.openButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Me.openButton.Size = New Size(84, 28)
            ' Both buttons are 84 wide with an 8-pixel gap between them. With a client width of
            ' 744, Open spans x 558–642 and Cancel spans x 650–734, ending 10 pixels from the
            ' right edge.
            Me.openButton.Location = New Point(Me.ClientSize.Width - 186, Me.ClientSize.Height - 42)
            Me.Controls.Add(Me.openButton)

            Me.closeButton.Text = "Cancel"
            Me.closeButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Me.closeButton.Size = New Size(84, 28)
            Me.closeButton.Location = New Point(Me.ClientSize.Width - 94, Me.ClientSize.Height - 42)
            Me.closeButton.DialogResult = DialogResult.Cancel
            Me.Controls.Add(Me.closeButton)

            ' Enter runs `OpenSelection` through the Open button. Escape closes the dialog with
            ' Cancel, because the Cancel button carries that `DialogResult`.
            Me.AcceptButton = Me.openButton
            Me.CancelButton = Me.closeButton

            ' The list is filled and the current capture preselected when the form loads, so the
            ' dialog opens with items already visible.
            AddHandler Me.Load, Sub()
                                    Me.InitializePicker(currentArchiveUrl)
                                End Sub
            AddHandler Me.Resize, AddressOf Me.WaybackPagePickerForm_Resize
            AddHandler Me.searchBox.TextChanged, AddressOf Me.SearchBox_TextChanged
            AddHandler Me.resultsList.DoubleClick, AddressOf Me.OpenSelection
            AddHandler Me.openButton.Click, AddressOf Me.OpenSelection

            ThemeHelper.ApplyReadableLegacyTheme(Me)
            ThemeHelper.MakeListBoxReadable(Me.resultsList)
        End Sub

        ''' <summary>
        ''' Shows every entry, then moves the selection to the entry whose archive URL matches the
        ''' page currently open. If nothing matches, the first entry selected by `ApplyFilter` stays
        ''' selected.
        ''' </summary>
        Private Sub InitializePicker(ByVal currentArchiveUrl As String)
            Me.ApplyFilter(String.Empty)

            If Not String.IsNullOrWhiteSpace(currentArchiveUrl) Then
                ' The scan runs over the unfiltered list just built, and the first
                ' case-insensitive match wins.
                For i As Integer = 0 To Me.resultsList.Items.Count - 1
                    Dim entry As WaybackPageEntry = TryCast(Me.resultsList.Items(i), WaybackPageEntry)
                    If entry IsNot Nothing AndAlso String.Equals(entry.archive_url, currentArchiveUrl, StringComparison.OrdinalIgnoreCase) Then
                        Me.resultsList.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the visible list from `allPages`. A blank or whitespace-only filter shows
        ''' everything. Otherwise an entry is kept when the trimmed text appears, ignoring case, in
        ''' its original URL or its archive URL.
        ''' </summary>
        Private Sub ApplyFilter(ByVal filterText As String)
            Dim trimmedFilter As String = filterText.Trim()
            Me.resultsList.BeginUpdate()
            Me.resultsList.Items.Clear()

            For Each entry As WaybackPageEntry In Me.allPages
                ' `original_url` may be Nothing in the JSON, so it is treated as empty.
                ' `archive_url` needs no guard, because entries with a blank archive URL never
                ' reach `pages`.
                If String.IsNullOrWhiteSpace(trimmedFilter) OrElse
                   If(entry.original_url, String.Empty).IndexOf(trimmedFilter, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   entry.archive_url.IndexOf(trimmedFilter, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Me.resultsList.Items.Add(entry)
                End If
            Next

            Me.resultsList.EndUpdate()

            ' Clearing the items resets the selection to -1, so after each filter pass the first
            ' match becomes selected and Enter or Open always has something to open.
            If Me.resultsList.Items.Count > 0 AndAlso Me.resultsList.SelectedIndex < 0 Then
                Me.resultsList.SelectedIndex = 0
            End If
        End Sub

        Private Sub SearchBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.ApplyFilter(Me.searchBox.Text)
        End Sub

        ''' <summary>
        ''' Shared by double-click and the Open button. With nothing selected it does nothing, so
        ''' the dialog stays open.
        ''' </summary>
        Private Sub OpenSelection(ByVal sender As Object, ByVal e As EventArgs)
            Me.SelectedEntry = TryCast(Me.resultsList.SelectedItem, WaybackPageEntry)

            If Me.SelectedEntry IsNot Nothing Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Repeats the constructor's size formulas with the new client size, so the margins and
        ''' button gaps stay fixed while the dialog is resized.
        ''' </summary>
        Private Sub WaybackPagePickerForm_Resize(ByVal sender As Object, ByVal e As EventArgs)
            Me.searchBox.Width = Me.ClientSize.Width - 24
            Me.resultsList.Size = New Size(Me.ClientSize.Width - 24, Me.ClientSize.Height - 128)
            Me.openButton.Location = New Point(Me.ClientSize.Width - 186, Me.ClientSize.Height - 42)
            Me.closeButton.Location = New Point(Me.ClientSize.Width - 94, Me.ClientSize.Height - 42)
        End Sub
    End Class

    ''' <summary>
    ''' May be Nothing. The Activated and FormClosing handlers check for that before using it.
    ''' </summary>
    Private ReadOnly TheMainWindow As MainWindow
    Private ReadOnly CurrentSession As UserSession
    ''' <summary>
    ''' A single instance is kept for the lifetime of the window and used for every random pick.
    ''' </summary>
    Private ReadOnly randomizer As New Random()
    ''' <summary>
    ''' Holds only non-null entries with a non-blank `archive_url`. It stays empty when the JSON
    ''' file is missing or cannot be parsed, and callers check `Count = 0` for that case.
    ''' </summary>
    Private ReadOnly pages As New List(Of WaybackPageEntry)()
    ''' <summary>
    ''' The last entry opened through `NavigateToEntry`. Typed URLs that match no entry leave it
    ''' unchanged. It drives the picker's preselection and the fallback title.
    ''' </summary>
    Private currentEntry As WaybackPageEntry
    ''' <summary>
    ''' Makes the startup navigation in the Shown handler run only once.
    ''' </summary>
    Private startupPageLoaded As Boolean

    ''' <summary>
    ''' The controls must exist before `LoadWaybackEntries` writes status text.
    ''' `UpdateNavigationButtons` runs before any navigation, so Back, Forward and Stop start from
    ''' the control's idle state.
    ''' </summary>
    Public Sub New(ByVal mainwindow As MainWindow, thisSession As UserSession)
        Me.TheMainWindow = mainwindow
        Me.CurrentSession = thisSession
        InitializeChrome()
        LoadWaybackEntries()
        ApplyLegacySurface()
        UpdateNavigationButtons()
    End Sub

    Private Sub InitializeChrome()
        Me.AutoScaleMode = AutoScaleMode.None
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(900, 620)
        Me.Text = "PRODIGY ® Web Browser"
        Me.Icon = AssetLoader.LoadIcon("prodstarico.ico")

        Me.legacyMenu.Dock = DockStyle.Top
        Me.legacyMenu.GripStyle = ToolStripGripStyle.Hidden
        Me.legacyMenu.RenderMode = ToolStripRenderMode.System
        Me.legacyMenu.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular)

        ' File and Edit are added as empty top-level menus. Only Options, Navigate and Help carry
        ' items.
        Me.legacyMenu.Items.AddRange(New ToolStripItem() {
            BuildMenu("File"),
            BuildMenu("Edit"),
            BuildOptionsMenu(),
            BuildNavigateMenu(),
            BuildHelpMenu()
        })
        Me.Controls.Add(Me.legacyMenu)
        Me.MainMenuStrip = Me.legacyMenu

        Me.toolBar.Dock = DockStyle.Top
        Me.toolBar.GripStyle = ToolStripGripStyle.Hidden
        Me.toolBar.RenderMode = ToolStripRenderMode.System
        Me.toolBar.ImageScalingSize = New Size(16, 16)

        Me.toolBar.Items.AddRange(New ToolStripItem() {
            Me.stopButton,
            Me.backButton,
            Me.forwardButton,
            Me.homeButton,
            Me.hotListButton,
            Me.saveButton,
            Me.reloadButton,
            New ToolStripSeparator(),
            Me.loadImagesButton
        })
        Me.Controls.Add(Me.toolBar)

        ' These buttons start disabled. `UpdateNavigationButtons` and the Navigating handler turn
        ' them on once the browser has history or is busy.
        Me.stopButton.Enabled = False
        Me.backButton.Enabled = False
        Me.forwardButton.Enabled = False
        Me.saveButton.Enabled = False
        ' This toggle only changes the status message (see `LoadImagesButton_CheckedChanged`). It
        ' does not change what the browser loads.
        Me.loadImagesButton.CheckOnClick = True
        Me.loadImagesButton.Checked = True

        AddHandler Me.stopButton.Click, AddressOf Me.StopButton_Click
        AddHandler Me.backButton.Click, AddressOf Me.BackButton_Click
        AddHandler Me.forwardButton.Click, AddressOf Me.ForwardButton_Click
        AddHandler Me.homeButton.Click, AddressOf Me.HomeButton_Click
        AddHandler Me.hotListButton.Click, AddressOf Me.HotListButton_Click
        AddHandler Me.reloadButton.Click, AddressOf Me.ReloadButton_Click
        AddHandler Me.loadImagesButton.CheckedChanged, AddressOf Me.LoadImagesButton_CheckedChanged

        Me.chromeHost.Dock = DockStyle.Top
        Me.chromeHost.Height = 78
        Me.chromeHost.Padding = New Padding(8, 6, 8, 6)
        Me.Controls.Add(Me.chromeHost)

        ' 54 by 54 is the area the logo drawing in `LogoPanel_Paint` is laid out for.
        Me.logoPanel.Location = New Point(8, 6)
        Me.logoPanel.Size = New Size(54, 54)
        AddHandler Me.logoPanel.Paint, AddressOf Me.LogoPanel_Paint
        Me.chromeHost.Controls.Add(Me.logoPanel)

        ' The panels start at x = 70, right of the logo. `LayoutChrome` sizes their widths from
        ' the host width minus this offset and the padding.
        Me.titlePanel.Location = New Point(70, 6)
        Me.titlePanel.Height = 24
        Me.titlePanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.chromeHost.Controls.Add(Me.titlePanel)

        Me.titleLabel.AutoSize = True
        Me.titleLabel.Location = New Point(0, 5)
        Me.titleLabel.Text = "Document Title:"
        Me.titlePanel.Controls.Add(Me.titleLabel)

        Me.titleHistory.DropDownStyle = ComboBoxStyle.DropDown
        Me.titleHistory.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Each combo sits at x = 122, past its bold label. `LayoutChrome` keeps its width at the
        ' panel width minus 128.
        Me.titleHistory.Location = New Point(122, 1)
        Me.titleHistory.Width = 800
        AddHandler Me.titleHistory.KeyDown, AddressOf Me.TitleHistory_KeyDown
        Me.titlePanel.Controls.Add(Me.titleHistory)

        Me.urlPanel.Location = New Point(70, 34)
        Me.urlPanel.Height = 24
        Me.urlPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.chromeHost.Controls.Add(Me.urlPanel)

        Me.urlLabel.AutoSize = True
        Me.urlLabel.Location = New Point(0, 5)
        Me.urlLabel.Text = "Document URL:"
        Me.urlPanel.Controls.Add(Me.urlLabel)

        Me.urlHistory.DropDownStyle = ComboBoxStyle.DropDown
        Me.urlHistory.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.urlHistory.Location = New Point(122, 1)
        Me.urlHistory.Width = 800
        AddHandler Me.urlHistory.KeyDown, AddressOf Me.UrlHistory_KeyDown
        Me.urlPanel.Controls.Add(Me.urlHistory)

        Me.pageHost.Dock = DockStyle.Fill
        Me.pageHost.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(Me.pageHost)

        Me.browser.Dock = DockStyle.Fill
        ' Script errors on archived pages are hidden instead of raising dialogs, and the control's
        ' own right-click menu is turned off.
        Me.browser.ScriptErrorsSuppressed = True
        Me.browser.IsWebBrowserContextMenuEnabled = False
        Me.browser.WebBrowserShortcutsEnabled = True
        AddHandler Me.browser.Navigating, AddressOf Me.Browser_Navigating
        AddHandler Me.browser.DocumentCompleted, AddressOf Me.Browser_DocumentCompleted
        AddHandler Me.browser.DocumentTitleChanged, AddressOf Me.Browser_DocumentTitleChanged
        AddHandler Me.browser.StatusTextChanged, AddressOf Me.Browser_StatusTextChanged
        Me.pageHost.Controls.Add(Me.browser)

        Me.statusStrip.Dock = DockStyle.Bottom
        Me.statusStrip.Items.Add(Me.statusLabel)
        Me.Controls.Add(Me.statusStrip)

        AddHandler Me.Resize, AddressOf Me.ProdigyWebBrowser_Resize
        AddHandler Me.Activated, AddressOf Me.ProdigyWebBrowser_Activated
        AddHandler Me.FormClosing, AddressOf Me.ProdigyWebBrowser_FormClosing
        AddHandler Me.Shown, AddressOf Me.ProdigyWebBrowser_Shown
    End Sub

    Private Function BuildMenu(ByVal text As String) As ToolStripMenuItem
        Return New ToolStripMenuItem(text)
    End Function

    ''' <summary>
    ''' The menu item and the toolbar button mirror each other's checked state. The two handlers do
    ''' not loop forever, because setting `Checked` to the value it already has raises no further
    ''' change event.
    ''' </summary>
    Private Function BuildOptionsMenu() As ToolStripMenuItem
        Dim menuItem As New ToolStripMenuItem("Options")
        Dim loadImagesMenuItem As New ToolStripMenuItem("Load Images") With {
            .Checked = True,
            .CheckOnClick = True
        }
        AddHandler loadImagesMenuItem.CheckedChanged, Sub() Me.loadImagesButton.Checked = loadImagesMenuItem.Checked
        AddHandler Me.loadImagesButton.CheckedChanged, Sub() loadImagesMenuItem.Checked = Me.loadImagesButton.Checked
        menuItem.DropDownItems.Add(loadImagesMenuItem)
        Return menuItem
    End Function

    ''' <summary>
    ''' "Random Page" and "Home" both call `HomeButton_Click`, so both open a random capture.
    ''' </summary>
    Private Function BuildNavigateMenu() As ToolStripMenuItem
        Dim navigateMenu As New ToolStripMenuItem("Navigate")
        Dim randomPageMenuItem As New ToolStripMenuItem("Random Page")
        Dim hotListMenuItem As New ToolStripMenuItem("HotList...")
        Dim homeMenuItem As New ToolStripMenuItem("Home")
        Dim backMenuItem As New ToolStripMenuItem("Back")
        Dim forwardMenuItem As New ToolStripMenuItem("Forward")
        AddHandler randomPageMenuItem.Click, AddressOf Me.HomeButton_Click
        AddHandler hotListMenuItem.Click, AddressOf Me.HotListButton_Click
        AddHandler homeMenuItem.Click, AddressOf Me.HomeButton_Click
        AddHandler backMenuItem.Click, AddressOf Me.BackButton_Click
        AddHandler forwardMenuItem.Click, AddressOf Me.ForwardButton_Click
        navigateMenu.DropDownItems.AddRange(New ToolStripItem() {randomPageMenuItem, hotListMenuItem, New ToolStripSeparator(), homeMenuItem, backMenuItem, forwardMenuItem})
        Return navigateMenu
    End Function

    Private Function BuildHelpMenu() As ToolStripMenuItem
        Dim helpMenu As New ToolStripMenuItem("Help")
        Dim aboutMenuItem As New ToolStripMenuItem("About...")
        AddHandler aboutMenuItem.Click, Sub() MessageBox.Show(Me, "This browser loads random Wayback Machine captures from pages.prodigy.com using Historical_Resources/pages_prodigy_wayback_urls.json.", "PRODIGY ® Web Browser", MessageBoxButtons.OK, MessageBoxIcon.Information)
        helpMenu.DropDownItems.Add(aboutMenuItem)
        Return helpMenu
    End Function

    ''' <summary>
    ''' Applies the shared theme first, then overrides the form and chrome colours and fonts. The
    ''' three `ApplyReadableToolStrip` calls come last, after the strips' own colours are set.
    ''' </summary>
    Private Sub ApplyLegacySurface()
        ThemeHelper.ApplyReadableLegacyTheme(Me)
        Me.BackColor = Color.FromArgb(219, 216, 197)
        Me.chromeHost.BackColor = Color.FromArgb(224, 221, 205)
        Me.titlePanel.BackColor = Me.chromeHost.BackColor
        Me.urlPanel.BackColor = Me.chromeHost.BackColor
        Me.logoPanel.BackColor = Me.chromeHost.BackColor
        Me.pageHost.BackColor = Color.White
        Me.browser.BackColor = Color.White
        Me.titleLabel.BackColor = Me.chromeHost.BackColor
        Me.urlLabel.BackColor = Me.chromeHost.BackColor
        Me.titleLabel.Font = New Font("Microsoft Sans Serif", 9.0!, FontStyle.Bold)
        Me.urlLabel.Font = New Font("Microsoft Sans Serif", 9.0!, FontStyle.Bold)
        Me.titleHistory.Font = New Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular)
        Me.urlHistory.Font = New Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular)
        Me.legacyMenu.BackColor = SystemColors.Control
        Me.toolBar.BackColor = SystemColors.Control
        Me.statusStrip.BackColor = SystemColors.Control
        Me.statusLabel.Text = "Ready"

        ThemeHelper.ApplyReadableToolStrip(Me.legacyMenu)
        ThemeHelper.ApplyReadableToolStrip(Me.toolBar)
        ThemeHelper.ApplyReadableToolStrip(Me.statusStrip)
    End Sub

    ''' <summary>
    ''' Clears `pages` and then fills it from the JSON file. On a missing file, or on any read or
    ''' parse failure, the list stays empty and only the status text (and a warning box on failure)
    ''' reports it.
    ''' </summary>
    Private Sub LoadWaybackEntries()
        Me.pages.Clear()
        Dim jsonPath As String = ResolveWaybackJsonPath()

        If String.IsNullOrWhiteSpace(jsonPath) OrElse Not File.Exists(jsonPath) Then
            Me.statusLabel.Text = "Wayback page list not found."
            Return
        End If

        Try
            Dim serializer As New JavaScriptSerializer()
            ' Raised from the serializer's default length limit, which would otherwise make
            ' `Deserialize` throw on a long page list.
            serializer.MaxJsonLength = Integer.MaxValue
            Dim jsonContents As String = File.ReadAllText(jsonPath)
            Dim loadedEntries As List(Of WaybackPageEntry) = serializer.Deserialize(Of List(Of WaybackPageEntry))(jsonContents)

            If loadedEntries IsNot Nothing Then
                ' Drops null records and records without an archive URL, which keeps the invariant
                ' documented on `pages`.
                Me.pages.AddRange(loadedEntries.Where(Function(entry) entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entry.archive_url)))
            End If

            Me.statusLabel.Text = "Loaded " & Me.pages.Count.ToString() & " archived pages."
        Catch ex As Exception
            Me.statusLabel.Text = "Unable to load page list."
            MessageBox.Show(Me,
                            "The Wayback page list could not be loaded." & Environment.NewLine & Environment.NewLine & ex.Message,
                            "PRODIGY ® Web Browser",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the list next to the executable first, then four and then three directory levels
    ''' above it. The first existing file wins.
    ''' </summary>
    Private Function ResolveWaybackJsonPath() As String
        Dim candidatePaths As String() = {
            Path.Combine(Application.StartupPath, "Historical_Resources", "pages_prodigy_wayback_urls.json"),
            Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "..", "Historical_Resources", "pages_prodigy_wayback_urls.json")),
            Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "Historical_Resources", "pages_prodigy_wayback_urls.json"))
        }

        For Each candidatePath As String In candidatePaths
            If File.Exists(candidatePath) Then
                Return candidatePath
            End If
        Next

        ' When no candidate exists, the four-levels-up path is returned anyway. The caller's
        ' `File.Exists` check then fails, and `NavigateToRandomPage` shows that path in the URL
        ' box.
        Return candidatePaths(1)
    End Function

    ''' <summary>
    ''' With an empty list it writes a local fallback page and shows the expected JSON path in the
    ''' URL box. Otherwise it picks a uniformly random entry.
    ''' </summary>
    Private Sub NavigateToRandomPage()
        If Me.pages.Count = 0 Then
            Me.browser.DocumentText = Me.BuildFallbackDocument("Wayback List Missing", "The pages.prodigy.com archive list was not available, so the browser could not choose a startup page.")
            Me.titleHistory.Text = "Wayback List Missing"
            Me.urlHistory.Text = Me.ResolveWaybackJsonPath()
            Return
        End If

        ' `Next(n)` returns 0 through n - 1. With 3 pages the index is 0, 1 or 2, so it is always
        ' in range.
        Dim entry As WaybackPageEntry = Me.pages(Me.randomizer.Next(Me.pages.Count))
        Me.NavigateToEntry(entry)
    End Sub

    ''' <summary>
    ''' The single place that sets `currentEntry`. Entries without an archive URL are ignored
    ''' without any change to the UI.
    ''' </summary>
    Private Sub NavigateToEntry(ByVal entry As WaybackPageEntry)
        If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.archive_url) Then
            Return
        End If

        Me.currentEntry = entry
        Me.statusLabel.Text = "Getting " & entry.archive_url & "..."
        Me.titleHistory.Text = entry.original_url
        Me.urlHistory.Text = entry.archive_url
        ' Records the requested archive URL. `Browser_DocumentCompleted` later records the URL the
        ' control ended on, and `AddComboHistory` moves a repeated value to the top instead of
        ' adding it twice.
        Me.AddComboHistory(Me.urlHistory, entry.archive_url)
        Me.browser.Navigate(entry.archive_url)
        Me.UpdateNavigationButtons()
    End Sub

    ''' <summary>
    ''' Handles Enter in the URL box. Text matching a known entry is routed through
    ''' `NavigateToEntry`, so title fallback and picker preselection follow it. Any other text is
    ''' opened directly, and `currentEntry` is left as it was.
    ''' </summary>
    Private Sub NavigateToTypedUrl()
        Dim targetUrl As String = Me.urlHistory.Text.Trim()

        If String.IsNullOrWhiteSpace(targetUrl) Then
            Return
        End If

        ' A typed value matches either an entry's archive URL or its original URL, ignoring case.
        Dim knownEntry As WaybackPageEntry = Me.pages.FirstOrDefault(Function(entry) String.Equals(entry.archive_url, targetUrl, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(entry.original_url, targetUrl, StringComparison.OrdinalIgnoreCase))

        If knownEntry IsNot Nothing Then
            Me.NavigateToEntry(knownEntry)
            Return
        End If

        If Not targetUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not targetUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            targetUrl = "https://" & targetUrl
        End If

        Me.statusLabel.Text = "Getting " & targetUrl & "..."
        Me.AddComboHistory(Me.urlHistory, targetUrl)
        Me.browser.Navigate(targetUrl)
        Me.UpdateNavigationButtons()
    End Sub

    ''' <summary>
    ''' Keeps a most-recent-first list of up to 25 distinct strings. A value already present,
    ''' ignoring case, is removed and reinserted at index 0. Blank values are ignored.
    ''' </summary>
    Private Sub AddComboHistory(ByVal target As ComboBox, ByVal value As String)
        If String.IsNullOrWhiteSpace(value) Then
            Return
        End If

        Dim existingIndex As Integer = -1
        For i As Integer = 0 To target.Items.Count - 1
            If String.Equals(CStr(target.Items(i)), value, StringComparison.OrdinalIgnoreCase) Then
                existingIndex = i
                Exit For
            End If
        Next

        If existingIndex >= 0 Then
            target.Items.RemoveAt(existingIndex)
        End If

        target.Items.Insert(0, value)

        ' After an insert at most one item is over the limit, but the loop trims from the end
        ' until 25 remain.
        While target.Items.Count > 25
            target.Items.RemoveAt(target.Items.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' Builds a small self-contained HTML page for `DocumentText`. The meta tag asks the IE-based
    ''' control to use its newest document mode.
    ''' </summary>
    Private Function BuildFallbackDocument(ByVal title As String, ByVal bodyText As String) As String
        Return "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge' /><style>body{font-family:Tahoma,Arial,sans-serif;background:#ffffff;color:#000000;padding:16px;}h1{font-size:18px;margin:0 0 12px 0;}p{font-size:12px;line-height:1.4;}</style></head><body><h1>" & title & "</h1><p>" & bodyText & "</p></body></html>"
    End Function

    ''' <summary>
    ''' Reads the control's own history and busy state, so the buttons follow the browser rather
    ''' than any list kept here.
    ''' </summary>
    Private Sub UpdateNavigationButtons()
        Me.backButton.Enabled = Me.browser.CanGoBack
        Me.forwardButton.Enabled = Me.browser.CanGoForward
        Me.stopButton.Enabled = Me.browser.IsBusy
    End Sub

    ''' <summary>
    ''' The 78 subtracted is the panels' left offset of 70 plus 8 pixels of right padding, and 128
    ''' leaves room for the label. A 1000-pixel-wide host gives 922-pixel panels and 794-pixel
    ''' combos. Below 478 pixels the panels stop at 400 wide.
    ''' </summary>
    Private Sub LayoutChrome()
        Dim comboWidth As Integer = Math.Max(400, Me.chromeHost.ClientSize.Width - 78)
        Me.titlePanel.Width = comboWidth
        Me.urlPanel.Width = comboWidth
        Me.titleHistory.Width = Math.Max(200, Me.titlePanel.Width - 128)
        Me.urlHistory.Width = Math.Max(200, Me.urlPanel.Width - 128)
    End Sub

    Private Sub StopButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.browser.Stop()
        Me.UpdateNavigationButtons()
        Me.statusLabel.Text = "Stopped."
    End Sub

    ''' <summary>
    ''' The button state read right after `GoBack` may still be the old one.
    ''' `Browser_DocumentCompleted` refreshes it once the page arrives.
    ''' </summary>
    Private Sub BackButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.browser.CanGoBack Then
            Me.browser.GoBack()
        End If

        Me.UpdateNavigationButtons()
    End Sub

    Private Sub ForwardButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.browser.CanGoForward Then
            Me.browser.GoForward()
        End If

        Me.UpdateNavigationButtons()
    End Sub

    Private Sub HomeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.NavigateToRandomPage()
    End Sub

    ''' <summary>
    ''' With no pages loaded it shows a message instead of opening an empty picker. Otherwise a
    ''' confirmed pick is opened through `NavigateToEntry`.
    ''' </summary>
    Private Sub HotListButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.pages.Count = 0 Then
            MessageBox.Show(Me, "No archived pages were available to browse.", "PRODIGY ® Web Browser", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The picker is disposed when the block ends, so `SelectedEntry` is read inside it. With
        ' no current entry an empty string is passed, and the picker falls back to selecting its
        ' first item.
        Using picker As New WaybackPagePickerForm(Me.pages, If(Me.currentEntry?.archive_url, String.Empty))
            If picker.ShowDialog(Me) = DialogResult.OK AndAlso picker.SelectedEntry IsNot Nothing Then
                Me.NavigateToEntry(picker.SelectedEntry)
            End If
        End Using
    End Sub

    Private Sub ReloadButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.browser.Refresh()
        Me.UpdateNavigationButtons()
    End Sub

    ''' <summary>
    ''' Only the status message changes. The control keeps loading images whichever state is chosen.
    ''' </summary>
    Private Sub LoadImagesButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.statusLabel.Text = If(Me.loadImagesButton.Checked, "Load Images is on. Archive.org content will render normally.", "Load Images is off visually only. The WinForms browser control cannot suppress remote images per-page.")
    End Sub

    ''' <summary>
    ''' Enter in the title box opens the first entry whose original URL equals the trimmed text,
    ''' ignoring case. Text that matches nothing is ignored.
    ''' </summary>
    Private Sub TitleHistory_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then
            Return
        End If

        ' Marking the key handled and suppressing it stops the combo box from also processing the
        ' Enter.
        e.Handled = True
        e.SuppressKeyPress = True
        Dim knownEntry As WaybackPageEntry = Me.pages.FirstOrDefault(Function(entry) String.Equals(entry.original_url, Me.titleHistory.Text.Trim(), StringComparison.OrdinalIgnoreCase))

        If knownEntry IsNot Nothing Then
            Me.NavigateToEntry(knownEntry)
        End If
    End Sub

    Private Sub UrlHistory_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then
            Return
        End If

        e.Handled = True
        e.SuppressKeyPress = True
        Me.NavigateToTypedUrl()
    End Sub

    ''' <summary>
    ''' Enables Stop as soon as any navigation starts. `UpdateNavigationButtons` later sets it from
    ''' `IsBusy`.
    ''' </summary>
    Private Sub Browser_Navigating(ByVal sender As Object, ByVal e As WebBrowserNavigatingEventArgs)
        Me.stopButton.Enabled = True
        Me.statusLabel.Text = "Getting " & e.Url.ToString() & "..."
    End Sub

    Private Sub Browser_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
        ' Without a URL there is nothing to record in history. A frame's document, or the blank
        ' document behind the local fallback page, leaves the URL box and history alone.
        If e.Url Is Nothing OrElse e.Url <> Me.browser.Url OrElse e.Url.AbsoluteUri = "about:blank" Then
            Return
        End If

        ' The URL box and history take the address the control actually ended on, which need not
        ' be the one that was requested.
        Me.urlHistory.Text = e.Url.ToString()
        Me.AddComboHistory(Me.urlHistory, e.Url.ToString())
        Me.UpdateNavigationButtons()
        Me.statusLabel.Text = "Done"
    End Sub

    ''' <summary>
    ''' Falls back to the current entry's original URL, or to "Archived page" when there is none, so
    ''' the title box and the window caption are never left blank.
    ''' </summary>
    Private Sub Browser_DocumentTitleChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim documentTitle As String = Me.browser.DocumentTitle
        If String.IsNullOrWhiteSpace(documentTitle) Then
            documentTitle = If(Me.currentEntry IsNot Nothing, Me.currentEntry.original_url, "Archived page")
        End If

        Me.titleHistory.Text = documentTitle
        Me.AddComboHistory(Me.titleHistory, documentTitle)
        Me.Text = "PRODIGY ® Web Browser - " & documentTitle
    End Sub

    ''' <summary>
    ''' Blank status text from the control is ignored, so the last meaningful message stays visible.
    ''' </summary>
    Private Sub Browser_StatusTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not String.IsNullOrWhiteSpace(Me.browser.StatusText) Then
            Me.statusLabel.Text = Me.browser.StatusText
        End If
    End Sub

    ''' <summary>
    ''' Every shape is centred on (26, 26) inside the 54-pixel panel. The 40-pixel circle at 6 plus
    ''' 20, the 34-by-16 and 16-by-34 ellipses, the 8-pixel dot at 22 plus 4, and both lines all
    ''' share that centre.
    ''' </summary>
    Private Sub LogoPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(Me.logoPanel.BackColor)

        Using outlinePen As New Pen(Color.Magenta, 2.0!)
            Using fillBrush As New SolidBrush(Color.Magenta)
                Using spokePen As New Pen(Color.Magenta, 1.5!)
                    e.Graphics.DrawEllipse(outlinePen, 6, 6, 40, 40)
                    e.Graphics.DrawEllipse(outlinePen, 9, 18, 34, 16)
                    e.Graphics.DrawEllipse(outlinePen, 18, 9, 16, 34)
                    e.Graphics.FillEllipse(fillBrush, 22, 22, 8, 8)
                    e.Graphics.DrawLine(spokePen, 26, 10, 26, 42)
                    e.Graphics.DrawLine(spokePen, 10, 26, 42, 26)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maximizes and opens a random capture only on the first run. The flag stops a repeat if the
    ''' handler runs again.
    ''' </summary>
    Private Sub ProdigyWebBrowser_Shown(ByVal sender As Object, ByVal e As EventArgs)
        If Me.startupPageLoaded Then
            Return
        End If

        Me.startupPageLoaded = True
        Me.WindowState = FormWindowState.Maximized
        Me.NavigateToRandomPage()
    End Sub

    Private Sub ProdigyWebBrowser_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Me.LayoutChrome()
    End Sub

    ''' <summary>
    ''' Reports activation to the main window, when there is one.
    ''' </summary>
    Private Sub ProdigyWebBrowser_Activated(ByVal sender As Object, ByVal e As EventArgs)
        If Me.TheMainWindow IsNot Nothing Then
            Me.TheMainWindow.TrackWindowActivity(Me)
        End If
    End Sub

    ''' <summary>
    ''' Closes normally when the application or Windows is exiting, or when the main window reports
    ''' it is shutting down. Any other close is cancelled and the window is hidden, so its page,
    ''' history and loaded list survive until it is shown again.
    ''' </summary>
    Private Sub ProdigyWebBrowser_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.ApplicationExitCall OrElse e.CloseReason = CloseReason.WindowsShutDown Then
            Return
        End If

        If Me.TheMainWindow IsNot Nothing AndAlso Me.TheMainWindow.IsShuttingDown Then
            Return
        End If

        e.Cancel = True
        Me.Hide()
    End Sub
End Class
