' Owner-drawn flat button whose colors come from three style flags, the hover state and the
' enabled state, painted as a rounded box holding an optional glyph and one centered line of text.
' The mouse enter, mouse leave and enabled-change handlers only update state and invalidate. All
' drawing happens in OnPaint, which reads that state on each repaint.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class ModernButton
    Inherits Button

    Private pointerInside As Boolean
    Public Property Primary As Boolean
    Public Property Caution As Boolean
    Public Property Quiet As Boolean
    Public Property GlyphKind As UiGlyph = UiGlyph.None

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.Font = New Font("맑은 고딕", 9.0!, FontStyle.Bold)
        Me.Cursor = Cursors.Hand
        Me.FlatStyle = FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 0
        Me.Size = New Size(116, 40)
        Me.UseVisualStyleBackColor = False
        Me.Margin = New Padding(3)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Me.pointerInside = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        Me.pointerInside = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The parent's color is used only when it is fully opaque. A translucent parent, or no
        ' parent, falls back to Theme.Paper, so the area outside the rounded path always gets a
        ' solid color.
        Dim canvas As Color = If(Me.Parent Is Nothing OrElse Me.Parent.BackColor.A <> 255, Theme.Paper, Me.Parent.BackColor)
        e.Graphics.Clear(canvas)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim fillColor As Color = Theme.Paper
        Dim borderColor As Color = Theme.Outline
        Dim textColor As Color = Theme.Ink
        ' When several flags are set, Primary wins over Caution and Caution wins over Quiet. With
        ' no flag set, the default style changes only its fill on hover.
        If Me.Primary Then
            fillColor = Theme.Blue
            textColor = Color.White
            borderColor = Theme.Blue
            If Me.pointerInside Then fillColor = Color.FromArgb(35, 85, 204)
        ElseIf Me.Caution Then
            fillColor = Color.FromArgb(255, 241, 242)
            textColor = Theme.Red
            borderColor = Color.FromArgb(247, 216, 220)
            If Me.pointerInside Then fillColor = Color.FromArgb(255, 231, 234)
        ElseIf Me.Quiet Then
            fillColor = If(Me.pointerInside, Theme.BlueLight, Theme.Paper)
            borderColor = If(Me.pointerInside, Theme.BlueLight, Theme.Paper)
            textColor = Theme.Blue
        ElseIf Me.pointerInside Then
            fillColor = Color.FromArgb(242, 246, 252)
        End If
        ' Disabled colors are applied last, so they override every style and the hover fill.
        If Not Me.Enabled Then
            fillColor = Color.FromArgb(245, 246, 249)
            textColor = Color.FromArgb(167, 175, 189)
            borderColor = Color.FromArgb(235, 238, 243)
        End If

        ' The path is inset by half a pixel so the 1-pixel border stroke stays inside the client
        ' area. Width and height are kept at least 1 so very small buttons still produce a valid
        ' path.
        Using path = UiPainting.RoundedRectangle(New RectangleF(0.5F, 0.5F, Math.Max(1.0F, Me.Width - 1.5F), Math.Max(1.0F, Me.Height - 1.5F)), 9.0F)
            Using fill As New SolidBrush(fillColor), stroke As New Pen(borderColor)
                e.Graphics.FillPath(fill, path)
                e.Graphics.DrawPath(stroke, path)
            End Using
        End Using

        Dim textSize = TextRenderer.MeasureText(Me.Text, Me.Font, New Size(2000, 200), TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        ' The glyph takes 16 pixels plus a 6-pixel gap, hence 22. For example, 70-pixel text with
        ' a glyph in a 116-wide button gives a totalWidth of 92 and a contentLeft of (116-92)\2 =
        ' 12. Content wider than the button is pinned to the 5-pixel left margin.
        Dim totalWidth = textSize.Width + If(Me.GlyphKind = UiGlyph.None, 0, 22)
        Dim contentLeft = Math.Max(5, (Me.Width - totalWidth) \ 2)

        If Me.GlyphKind <> UiGlyph.None Then
            ' The 16x16 glyph is vertically centered but never placed above y=2. It is drawn in
            ' the text color, so it follows the hover, style and disabled colors.
            UiPainting.Glyph(e.Graphics, Me.GlyphKind, New Rectangle(contentLeft, Math.Max(2, (Me.Height - 16) \ 2), 16, 16), textColor)
            contentLeft += 22
        End If

        ' The text box starts after the glyph and keeps a 5-pixel right margin. EndEllipsis trims
        ' text that does not fit on the single line.
        Dim textBounds As New Rectangle(contentLeft, 1, Math.Max(1, Me.Width - contentLeft - 5), Math.Max(1, Me.Height - 2))
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, textBounds, textColor, TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)

        ' The focus rectangle is inset 5 pixels and is drawn only when keyboard focus cues are
        ' shown.
        If Me.Focused AndAlso Me.ShowFocusCues Then
            ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(5, 5, Math.Max(1, Me.Width - 11), Math.Max(1, Me.Height - 11)))
        End If
    End Sub
End Class
