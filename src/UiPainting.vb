' Shared drawing helpers for the custom controls: one builds rounded-rectangle outlines and the
' other strokes small line icons. Icons are laid out on a 20x20 grid and scaled into whatever
' bounds the caller passes. The same shapes therefore serve the 16-pixel button glyph and the
' 20-pixel sidebar glyph. Callers own the returned GraphicsPath and dispose it, as the controls do
' with Using.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class UiPainting
    ''' <summary>
    ''' The private constructor prevents instances; the class only holds Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds four quarter arcs clockwise, starting at the top-left corner, then closes the figure;
    ''' the straight edges come from the joins between the arcs. A zero or negative width or height
    ''' returns an empty path instead of throwing.
    ''' </summary>
    Public Shared Function RoundedRectangle(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return path
        ' The arc diameter is twice the radius, capped at the shorter side so opposite corners
        ' never overlap, and kept above zero for a zero radius. For example, a 200x10 track with
        ' radius 5 gives d=10, a full pill. A 114.5x38.5 button path with radius 9 gives d=18.
        Dim d As Single = Math.Min(Math.Min(rect.Width, rect.Height), Math.Max(0.1F, radius * 2.0F))
        path.AddArc(rect.Left, rect.Top, d, d, 180.0F, 90.0F)
        path.AddArc(rect.Right - d, rect.Top, d, d, 270.0F, 90.0F)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0.0F, 90.0F)
        path.AddArc(rect.Left, rect.Bottom - d, d, d, 90.0F, 90.0F)
        path.CloseFigure()
        Return path
    End Function

    Public Shared Sub Glyph(g As Graphics, kind As UiGlyph, bounds As Rectangle, color As Color)
        ' The graphics state is saved and restored in Finally, so the translate, scale and
        ' smoothing changes do not leak into the caller's later drawing, even if drawing throws.
        If kind = UiGlyph.None Then Return
        Dim state = g.Save()
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TranslateTransform(bounds.X, bounds.Y)
            ' For example, 16x16 bounds scale by 0.8, so grid point (10,10) lands 8 pixels right
            ' of and below the bounds origin. The 1.8 pen width is scaled too, to 1.44 pixels.
            g.ScaleTransform(bounds.Width / 20.0F, bounds.Height / 20.0F)

            Using p As New Pen(color, 1.8F)
                ' Round caps and joins keep short strokes and polyline corners soft at small
                ' sizes.
                p.StartCap = LineCap.Round
                p.EndCap = LineCap.Round
                p.LineJoin = LineJoin.Round

                ' A kind with no matching Case draws nothing, but the state is still restored.
                Select Case kind
                    Case UiGlyph.Files
                        g.DrawRectangle(p, 3, 3, 14, 14)
                        g.DrawLine(p, 6, 7, 14, 7)
                        g.DrawLine(p, 6, 11, 14, 11)
                        g.DrawLine(p, 6, 15, 11, 15)
                    Case UiGlyph.Shield
                        g.DrawLines(p, New Point() {New Point(10, 2), New Point(16, 4), New Point(16, 10),
                                                    New Point(14, 14), New Point(10, 18), New Point(6, 14),
                                                    New Point(4, 10), New Point(4, 4), New Point(10, 2)})
                        g.DrawLines(p, New Point() {New Point(7, 10), New Point(9, 12), New Point(13, 8)})
                    Case UiGlyph.Settings
                        g.DrawEllipse(p, 6, 6, 8, 8)
                        g.DrawEllipse(p, 2.5F, 2.5F, 15, 15)
                        ' Eight short ticks at 45-degree steps run from radius 8 to radius 9
                        ' around the center (10,10), just outside the 15-unit ring, whose radius
                        ' is 7.5.
                        For i = 0 To 7
                            Dim angle As Double = i * Math.PI / 4.0
                            g.DrawLine(p, CSng(10.0 + 8.0 * Math.Cos(angle)), CSng(10.0 + 8.0 * Math.Sin(angle)),
                                          CSng(10.0 + 9.0 * Math.Cos(angle)), CSng(10.0 + 9.0 * Math.Sin(angle)))
                        Next
                    Case UiGlyph.Eye
                        g.DrawBezier(p, 2, 10, 6, 3, 14, 3, 18, 10)
                        g.DrawBezier(p, 2, 10, 6, 17, 14, 17, 18, 10)
                        g.DrawEllipse(p, 7, 7, 6, 6)
                    Case UiGlyph.Logs
                        g.DrawLine(p, 4, 5, 16, 5)
                        g.DrawLine(p, 4, 10, 16, 10)
                        g.DrawLine(p, 4, 15, 12, 15)
                    Case UiGlyph.IdCard
                        g.DrawRectangle(p, 2.5F, 3.5F, 15, 13)
                        g.DrawEllipse(p, 5, 6, 4, 4)
                        g.DrawArc(p, 4.5F, 10.0F, 5.0F, 4.0F, 180.0F, 180.0F)
                        g.DrawLine(p, 11, 7, 15, 7)
                        g.DrawLine(p, 11, 11, 15, 11)
                    Case UiGlyph.Plus
                        g.DrawLine(p, 10, 3, 10, 17)
                        g.DrawLine(p, 3, 10, 17, 10)
                    Case UiGlyph.Minus
                        g.DrawLine(p, 4, 10, 16, 10)
                    Case UiGlyph.Trash
                        g.DrawLine(p, 4, 5, 16, 5)
                        g.DrawLine(p, 7, 3, 13, 3)
                        g.DrawRectangle(p, 6, 7, 8, 10)
                        g.DrawLine(p, 9, 9, 9, 14)
                        g.DrawLine(p, 11, 9, 11, 14)
                    Case UiGlyph.Play
                        g.DrawPolygon(p, New Point() {New Point(6, 3), New Point(16, 10), New Point(6, 17)})
                    Case UiGlyph.StopSquare
                        g.DrawRectangle(p, 5, 5, 10, 10)
                    Case UiGlyph.Folder
                        g.DrawLines(p, New Point() {New Point(2, 5), New Point(8, 5), New Point(10, 7), New Point(18, 7),
                                                    New Point(18, 16), New Point(2, 16), New Point(2, 5)})
                    Case UiGlyph.Search
                        g.DrawEllipse(p, 3.0F, 2.5F, 11.0F, 11.0F)
                        g.DrawLine(p, 13, 13, 18, 18)
                    Case UiGlyph.Copy
                        g.DrawRectangle(p, 6, 5, 11, 12)
                        g.DrawLine(p, 3, 14, 3, 2)
                        g.DrawLine(p, 3, 2, 14, 2)
                    Case UiGlyph.Download
                        g.DrawLine(p, 10, 2, 10, 13)
                        g.DrawLines(p, New Point() {New Point(6, 10), New Point(10, 14), New Point(14, 10)})
                        g.DrawLine(p, 3, 17, 17, 17)
                    Case UiGlyph.Info
                        g.DrawEllipse(p, 2, 2, 16, 16)
                        g.DrawLine(p, 10, 9, 10, 14)
                        ' The dot needs a brush because the pen only strokes outlines. It uses the
                        ' same color so it matches the line strokes.
                        Using dot As New SolidBrush(color)
                            g.FillEllipse(dot, 9.0F, 5.5F, 2.0F, 2.0F)
                        End Using
                    Case UiGlyph.Checkmark
                        g.DrawLines(p, New Point() {New Point(3, 10), New Point(8, 15), New Point(17, 5)})
                End Select
            End Using
        Finally
            g.Restore(state)
        End Try
    End Sub
End Class
