Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Module ThemeHelper
    ''' <summary>
    ''' Fixed palette that ApplyControlTheme, the list-box drawing and the menu renderer use when
    ''' readable mode is forced. The selection and menu colors are explicit RGB values rather than
    ''' system colors, so they look the same under dark or high-contrast settings.
    ''' </summary>
    Private ReadOnly LegacyBackColor As Color = SystemColors.Control
    Private ReadOnly LegacyForeColor As Color = Color.Black
    Private ReadOnly LegacyAccentColor As Color = Color.Purple
    Private ReadOnly LegacySelectionBackColor As Color = Color.FromArgb(0, 120, 215)
    Private ReadOnly LegacySelectionForeColor As Color = Color.White
    Private ReadOnly LegacyMenuBackColor As Color = SystemColors.Control
    Private ReadOnly LegacyMenuForeColor As Color = Color.Black
    Private ReadOnly LegacyMenuSelectBackColor As Color = Color.FromArgb(223, 236, 252)
    Private ReadOnly LegacyMenuBorderColor As Color = Color.FromArgb(140, 140, 140)

    ''' <summary>
    ''' Reads AppsUseLightTheme under the current user's Personalize key, where 0 means apps use the
    ''' dark theme: a value of 0 returns True and 1 returns False. A missing key, a missing value or
    ''' any exception, such as a value that cannot convert to an integer, falls back to False and
    ''' treats the system as light.
    ''' </summary>
    Public Function IsSystemDarkMode() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
                If key Is Nothing Then Return False

                Dim appsUseLightTheme = key.GetValue("AppsUseLightTheme")
                If appsUseLightTheme Is Nothing Then Return False

                Return Convert.ToInt32(appsUseLightTheme) = 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes two passes over the whole control tree. The classic pass resets colors to system
    ''' colors on every call; only when high contrast or dark mode is on does the second pass
    ''' overwrite them with the fixed palette. The second pass has to run last for the forced colors
    ''' to stick.
    ''' </summary>
    Public Sub ApplyReadableLegacyTheme(root As Control)
        ApplyClassicControlChrome(root)

        If ShouldForceReadableMode() Then
            ApplyControlTheme(root)
        End If
    End Sub

    ''' <summary>
    ''' True when Windows high contrast is on or apps use the dark theme. MakeListBoxReadable checks
    ''' the same test, so owner-drawn lists switch together with the rest of the form.
    ''' </summary>
    Public Function ShouldForceReadableMode() As Boolean
        Return SystemInformation.HighContrast OrElse IsSystemDarkMode()
    End Function

    ''' <summary>
    ''' Applies the fixed palette to a control and then recurses into each child in Controls. The
    ''' branches are tested top to bottom, so LinkLabel is checked before Label, which it derives
    ''' from; otherwise links would get plain label colors.
    ''' </summary>
    Private Sub ApplyControlTheme(control As Control)
        If TypeOf control Is Form Then
            Dim form = DirectCast(control, Form)
            ' A form with a background image keeps its own back color so the image is not painted
            ' over; only its text color changes.
            If form.BackgroundImage Is Nothing Then
                control.BackColor = LegacyBackColor
            End If
            control.ForeColor = LegacyForeColor
        ElseIf TypeOf control Is Panel OrElse TypeOf control Is GroupBox Then
            control.BackColor = LegacyBackColor
            control.ForeColor = LegacyForeColor
        ElseIf TypeOf control Is LinkLabel Then
            Dim link = DirectCast(control, LinkLabel)
            link.BackColor = LegacyBackColor
            link.ForeColor = LegacyAccentColor
            link.LinkColor = LegacyAccentColor
            link.ActiveLinkColor = Color.FromArgb(128, 0, 128)
            link.VisitedLinkColor = LegacyAccentColor
        ElseIf TypeOf control Is Label Then
            control.BackColor = LegacyBackColor
            control.ForeColor = LegacyForeColor
        ElseIf TypeOf control Is TextBox OrElse TypeOf control Is RichTextBox Then
            control.BackColor = Color.White
            control.ForeColor = LegacyForeColor
            ' Replaces the font with a regular-weight Microsoft Sans Serif of the same size, which
            ' drops any bold or italic style.
            control.Font = New Font("Microsoft Sans Serif", control.Font.Size, FontStyle.Regular)
        ElseIf TypeOf control Is ListBox Then
            control.BackColor = Color.White
            control.ForeColor = LegacyForeColor
            ' Same font swap for list boxes, but the size is raised to at least 8.25 points: a
            ' 7-point list becomes 8.25, while a 10-point list stays 10.
            control.Font = New Font("Microsoft Sans Serif", Math.Max(control.Font.Size, 8.25F), FontStyle.Regular)
        ElseIf TypeOf control Is Button OrElse TypeOf control Is RadioButton OrElse TypeOf control Is CheckBox Then
            control.BackColor = LegacyBackColor
            control.ForeColor = LegacyForeColor
            If TypeOf control Is Button Then
                Dim button = DirectCast(control, Button)
                ' Visual-style back color is turned off so the assigned BackColor is painted
                ' instead of the themed button face.
                button.UseVisualStyleBackColor = False
                button.FlatStyle = FlatStyle.Standard
            End If
        ElseIf TypeOf control Is MenuStrip Then
            ' Menu items are ToolStripItems, not child controls, so the Controls loop below never
            ' reaches them; the tool-strip styling handles them instead.
            ApplyReadableToolStrip(DirectCast(control, MenuStrip))
        End If

        For Each child As Control In control.Controls
            ApplyControlTheme(child)
        Next
    End Sub

    ''' <summary>
    ''' Recursively resets a control tree to system colors, so under a normal theme the form follows
    ''' the user's Windows palette. Labels only get a text color, and their background is left as it
    ''' was.
    ''' </summary>
    Private Sub ApplyClassicControlChrome(control As Control)
        If TypeOf control Is Form Then
            Dim form = DirectCast(control, Form)
            If form.BackgroundImage Is Nothing Then
                form.BackColor = SystemColors.Control
            End If
            form.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is Panel OrElse TypeOf control Is GroupBox Then
            control.BackColor = SystemColors.Control
            control.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is Label Then
            control.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is Button Then
            Dim button = DirectCast(control, Button)
            ' Buttons go back to OS-drawn, visual-style rendering, which undoes the standard flat
            ' style that ApplyControlTheme sets.
            button.UseVisualStyleBackColor = True
            button.FlatStyle = FlatStyle.System
            button.BackColor = SystemColors.Control
            button.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is CheckBox Then
            Dim checkBox = DirectCast(control, CheckBox)
            ' Check boxes and radio buttons turn visual-style back color off so the explicit
            ' Control back color is actually painted.
            checkBox.UseVisualStyleBackColor = False
            checkBox.BackColor = SystemColors.Control
            checkBox.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is RadioButton Then
            Dim radioButton = DirectCast(control, RadioButton)
            radioButton.UseVisualStyleBackColor = False
            radioButton.BackColor = SystemColors.Control
            radioButton.ForeColor = SystemColors.ControlText
        ElseIf TypeOf control Is GroupBox Then
            control.ForeColor = SystemColors.ControlText
        End If

        For Each child As Control In control.Controls
            ApplyClassicControlChrome(child)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing unless readable mode is forced. OwnerDrawFixed leaves item painting to the
    ''' DrawItem event, so the caller must attach DrawReadableListBoxItem to that event. Items are
    ''' made at least 16 pixels tall.
    ''' </summary>
    Public Sub MakeListBoxReadable(listBox As ListBox)
        If Not ShouldForceReadableMode() Then Return

        listBox.DrawMode = DrawMode.OwnerDrawFixed
        listBox.ItemHeight = Math.Max(listBox.ItemHeight, 16)
        listBox.BackColor = Color.White
        listBox.ForeColor = LegacyForeColor
        listBox.Font = New Font("Microsoft Sans Serif", Math.Max(listBox.Font.Size, 8.25F), FontStyle.Regular)
    End Sub

    Public Sub DrawReadableListBoxItem(sender As Object, e As DrawItemEventArgs)
        ' Index is -1 when there is no item to draw, such as in an empty list, so the handler
        ' returns before indexing Items.
        If e.Index < 0 Then Return

        Dim listBox = DirectCast(sender, ListBox)
        ' State is a bit mask, so only the Selected flag is tested; a selected item that also has
        ' focus still counts as selected.
        Dim isSelected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim backColor = If(isSelected, LegacySelectionBackColor, Color.White)
        Dim foreColor = If(isSelected, LegacySelectionForeColor, LegacyForeColor)

        Using backgroundBrush As New SolidBrush(backColor)
            Using foregroundBrush As New SolidBrush(foreColor)
                ' The background is filled first, then the item's ToString text is drawn from the
                ' top-left corner of its bounds in the list's font.
                e.Graphics.FillRectangle(backgroundBrush, e.Bounds)
                e.Graphics.DrawString(listBox.Items(e.Index).ToString(), listBox.Font, foregroundBrush, e.Bounds.Left, e.Bounds.Top)
            End Using
        End Using

        ' Drawn last so the focus outline sits on top of the filled background.
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Styles one item and, for menu items, its drop-down and every nested item by recursion, so
    ''' submenus at any depth get the menu palette.
    ''' </summary>
    Private Sub StyleToolStripItem(item As ToolStripItem)
        item.BackColor = LegacyMenuBackColor
        item.ForeColor = LegacyMenuForeColor
        item.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText

        If TypeOf item Is ToolStripMenuItem Then
            Dim menuItem = DirectCast(item, ToolStripMenuItem)
            menuItem.DropDown.BackColor = LegacyMenuBackColor
            menuItem.DropDown.ForeColor = LegacyMenuForeColor

            For Each child As ToolStripItem In menuItem.DropDownItems
                StyleToolStripItem(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Null strips are ignored. Render mode is set to professional and the renderer is then
    ''' replaced with LegacyMenuRenderer, whose color table supplies the selection and border
    ''' colors. The item loop then colors each top-level item and its submenus.
    ''' </summary>
    Public Sub ApplyReadableToolStrip(toolStrip As ToolStrip)
        If toolStrip Is Nothing Then Return

        toolStrip.BackColor = LegacyMenuBackColor
        toolStrip.ForeColor = LegacyMenuForeColor
        toolStrip.RenderMode = ToolStripRenderMode.Professional
        toolStrip.Renderer = New LegacyMenuRenderer()

        For Each item As ToolStripItem In toolStrip.Items
            StyleToolStripItem(item)
        Next
    End Sub

    ''' <summary>
    ''' Professional renderer driven by LegacyColorTable, with its own text and separator drawing.
    ''' </summary>
    Private Class LegacyMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Public Sub New()
            MyBase.New(New LegacyColorTable())
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            ' Enabled items use the menu text color and disabled ones a mid gray, and then the
            ' base class draws the text.
            e.TextColor = If(e.Item.Enabled, LegacyMenuForeColor, Color.FromArgb(96, 96, 96))
            MyBase.OnRenderItemText(e)
        End Sub

        ''' <summary>
        ''' Draws one horizontal line at mid-height in place of the base separator, inset 2 pixels
        ''' on the left and 3 on the right. For an item 6 high and 100 wide, the line runs from x 2
        ''' to 97 at y 3.
        ''' </summary>
        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
            Dim y As Integer = e.Item.Height \ 2
            Using separatorPen As New Pen(LegacyMenuBorderColor)
                e.Graphics.DrawLine(separatorPen, 2, y, e.Item.Width - 3, y)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Gives each gradient the same begin and end color, so selected items and the image margin
    ''' paint as flat solid fills instead of gradients.
    ''' </summary>
    Private Class LegacyColorTable
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return LegacyMenuSelectBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return LegacyMenuBorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return LegacyMenuSelectBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return LegacyMenuSelectBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return LegacyMenuBorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return LegacyMenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return LegacyMenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return LegacyMenuBackColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return LegacyMenuBackColor
            End Get
        End Property
    End Class
End Module
