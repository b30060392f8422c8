''' <summary>
''' Builds a bottom-docked, 37-pixel gray bar and paints its own bevels: a striped left strip, a
''' "&lt;" button, a blank button whose Paint handler draws a triangle, a flow panel of caption
''' buttons, and a blue status box pinned right. Each caption button is as wide as its caption
''' measured in the shared font, plus 8, but never under 28. On resize, the items panel fills the
''' space up to the status box, with a minimum of 180; at width 600 its left edge is 94, so it
''' becomes 600 − 186 = 414 wide and the box sits at 514. NavButton draws a normal or pushed bevel
''' from its left-press flag and shifts its text 1 pixel when pushed. It then raises its shadowed
''' Paint so overlays land on top.
''' </summary>
Public Class BottomNavBar
    Inherits UserControl

    Private Const BarHeight As Integer = 37
    Private Const InnerTop As Integer = 5
    Private Const ButtonHeight As Integer = 26
    Private Const LeftStripWidth As Integer = 24
    Private Const ArrowButtonWidth As Integer = 29
    Private Const RightStatusWidth As Integer = 82

    Private ReadOnly itemsPanel As FlowLayoutPanel
    ' One font for measuring captions and for every button, kept for the life of the process.
    Private Shared ReadOnly NavFont As New Font("Microsoft Sans Serif", 8.25F)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)

        BackColor = Color.FromArgb(192, 192, 192)
        Height = BarHeight
        Dock = DockStyle.Bottom
        Padding = New Padding(4, InnerTop, 4, 4)

        Dim leftStrip As New Panel() With {
            .Size = New Size(LeftStripWidth, ButtonHeight),
            .Location = New Point(4, InnerTop),
            .BackColor = Color.FromArgb(192, 192, 192)
        }
        AddHandler leftStrip.Paint, AddressOf PaintLeftStrip

        Dim backButton = CreateNavButton(ArrowButtonWidth, "<")
        backButton.Location = New Point(leftStrip.Right + 4, InnerTop)

        Dim forwardButton = CreateNavButton(ArrowButtonWidth, "")
        forwardButton.Location = New Point(backButton.Right + 2, InnerTop)
        AddHandler forwardButton.Paint, AddressOf PaintForwardButtonOverlay

        itemsPanel = New FlowLayoutPanel() With {
            .Location = New Point(forwardButton.Right + 2, InnerTop),
            .Size = New Size(400, ButtonHeight),
            .BackColor = Color.Transparent,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }

        For Each itemText In {"Menu", "Hot", "Web", "Mail", "Chat", "BBS", "Net", "?"}
            itemsPanel.Controls.Add(CreateNavButton(GetButtonWidth(itemText), itemText))
        Next

        Dim rightStatus As New Panel() With {
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Size = New Size(RightStatusWidth, ButtonHeight),
            .BackColor = Color.Blue
        }
        AddHandler rightStatus.Paint, AddressOf PaintRightStatus

        Controls.Add(leftStrip)
        Controls.Add(backButton)
        Controls.Add(forwardButton)
        Controls.Add(itemsPanel)
        Controls.Add(rightStatus)

        AddHandler Resize, Sub()
                               itemsPanel.Width = Math.Max(180, Width - (itemsPanel.Left + RightStatusWidth + 10))
                               rightStatus.Left = Width - rightStatus.Width - 4
                               rightStatus.Top = InnerTop
                           End Sub
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ControlPaint.DrawBorder(e.Graphics, ClientRectangle,
                                Color.White, 1, ButtonBorderStyle.Solid,
                                Color.White, 1, ButtonBorderStyle.Solid,
                                Color.FromArgb(64, 64, 64), 1, ButtonBorderStyle.Solid,
                                Color.FromArgb(64, 64, 64), 1, ButtonBorderStyle.Solid)
    End Sub

    Private Shared Function CreateNavButton(width As Integer, text As String) As NavButton
        Return New NavButton() With {
            .Text = text,
            .Width = width,
            .Height = ButtonHeight,
            .Margin = New Padding(0, 0, 2, 0),
            .TabStop = False
        }
    End Function

    Private Shared Function GetButtonWidth(caption As String) As Integer
        Return Math.Max(28, TextRenderer.MeasureText(caption, NavFont).Width + 8)
    End Function

    Private Sub PaintLeftStrip(sender As Object, e As PaintEventArgs)
        Dim strip As Control = CType(sender, Control)
        Dim stripRect As Rectangle = strip.ClientRectangle
        ControlPaint.DrawButton(e.Graphics, stripRect, ButtonState.Normal)

        Dim inner As Rectangle = Rectangle.Inflate(stripRect, -4, -4)
        For i As Integer = 0 To 4
            e.Graphics.DrawLine(Pens.Navy, inner.Left, inner.Top + (i * 3), inner.Right - 1, inner.Top + (i * 3))
        Next
        e.Graphics.DrawLine(Pens.Maroon, inner.Left + 2, inner.Top, inner.Left + 2, inner.Bottom - 1)
    End Sub

    Private Sub PaintForwardButtonOverlay(sender As Object, e As PaintEventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim midY As Integer = btn.ClientRectangle.Height \ 2
        Dim points = {
            New Point(19, midY),
            New Point(9, midY - 6),
            New Point(9, midY + 6)
        }
        e.Graphics.FillPolygon(Brushes.LightGray, points)
        e.Graphics.DrawPolygon(Pens.Gray, points)
    End Sub

    Private Sub PaintRightStatus(sender As Object, e As PaintEventArgs)
        Dim panel = CType(sender, Control)
        Dim rect = panel.ClientRectangle
        ControlPaint.DrawBorder(e.Graphics, rect,
                                Color.White, 1, ButtonBorderStyle.Solid,
                                Color.White, 1, ButtonBorderStyle.Solid,
                                Color.Navy, 1, ButtonBorderStyle.Solid,
                                Color.Navy, 1, ButtonBorderStyle.Solid)
    End Sub

    Private Class NavButton
        Inherits Button

        Private isPressed As Boolean

        ' OnPaint below skips Button's own painting, which is what raises Control.Paint, so this
        ' event takes its place: it is raised after the face is drawn, for overlays such as the
        ' forward arrow.
        Public Shadows Event Paint As PaintEventHandler

        Public Sub New()
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderSize = 0
            BackColor = Color.FromArgb(192, 192, 192)
            Font = NavFont
            SetStyle(ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.UserPaint, True)
        End Sub

        Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
            MyBase.OnMouseDown(mevent)
            If mevent.Button = MouseButtons.Left Then
                isPressed = True
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
            MyBase.OnMouseUp(mevent)
            isPressed = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
            Dim state As ButtonState = If(isPressed, ButtonState.Pushed, ButtonState.Normal)
            pevent.Graphics.Clear(BackColor)
            ControlPaint.DrawButton(pevent.Graphics, ClientRectangle, state)

            Dim rect As Rectangle = Rectangle.Inflate(ClientRectangle, -4, -3)
            If isPressed Then rect.Offset(1, 1)
            If Text.Length > 0 Then
                TextRenderer.DrawText(pevent.Graphics, Text, Font, rect, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
            End If
            RaiseEvent Paint(Me, pevent)
        End Sub
    End Class
End Class
