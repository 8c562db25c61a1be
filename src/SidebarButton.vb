' Owner-drawn navigation button for a sidebar. The active and hovered flags choose a highlighted
' rounded background, the text color and a left accent bar. A glyph is drawn at a fixed left
' inset, followed by one line of text. Setting IsActive repaints immediately; GlyphKind is a plain
' property that does not trigger a repaint.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class SidebarButton
    Inherits Button

    Private active As Boolean
    Private hovered As Boolean
    Public Property GlyphKind As UiGlyph
    Public Property IsActive As Boolean
        Get
            Return Me.active
        End Get
        Set(value As Boolean)
            Me.active = value
            Me.Invalidate()
        End Set
    End Property

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.Font = New Font("맑은 고딕", 10.0!, FontStyle.Bold)
        Me.FlatStyle = FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 0
        Me.Cursor = Cursors.Hand
        Me.BackColor = Theme.Sidebar
        Me.Height = 49
        Me.Margin = New Padding(0, 3, 0, 3)
        Me.TabStop = True
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Me.hovered = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        Me.hovered = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Theme.Sidebar)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Active takes precedence over hover when choosing the background. A button that is
        ' neither active nor hovered shows only the sidebar color.
        If Me.active OrElse Me.hovered Then
            Using bg As New SolidBrush(If(Me.active, Color.FromArgb(49, 70, 109), Color.FromArgb(33, 51, 81)))
                Using path = UiPainting.RoundedRectangle(New RectangleF(0, 1, Me.Width - 1, Me.Height - 2), 10.0F)
                    e.Graphics.FillPath(bg, path)
                End Using
            End Using
        End If

        Dim textColor As Color = If(Me.active, Color.White, Color.FromArgb(178, 191, 211))
        If Me.active Then
            Using accent As New SolidBrush(Color.FromArgb(94, 142, 252))
                ' The accent bar is 3 pixels wide and stops 12 pixels short of both the top and
                ' the bottom.
                e.Graphics.FillRectangle(accent, 1, 12, 3, Me.Height - 24)
            End Using
        End If
        ' The glyph is 20x20 at x=17 and vertically centered, and it shares the text color. The
        ' text starts at x=49, keeps an 8-pixel right margin and is never narrower than 20 pixels.
        UiPainting.Glyph(e.Graphics, Me.GlyphKind, New Rectangle(17, (Me.Height - 20) \ 2, 20, 20), textColor)
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Rectangle(49, 0, Math.Max(20, Me.Width - 57), Me.Height), textColor, TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)

        If Me.Focused AndAlso Me.ShowFocusCues Then
            ' The focus rectangle is drawn only when keyboard focus cues are shown.
            ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(7, 6, Me.Width - 15, Me.Height - 13))
        End If
    End Sub
End Class
