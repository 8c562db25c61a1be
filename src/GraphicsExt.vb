' Adds a Graphics helper that fills a rectangle whose corners are rounded by four quarter-circle
' arcs.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Module GraphicsExt
    Public Sub FillRoundedRectangle(g As Graphics, brush As Brush, rectangle As RectangleF, radius As Single)
        Using path = New GraphicsPath()
            ' The diameter never drops below 2, the arcs run clockwise from the top-left corner,
            ' and CloseFigure joins the last arc to the first.
            Dim diameter = Math.Max(2.0F, radius * 2.0F)
            path.AddArc(rectangle.X, rectangle.Y, diameter, diameter, 180.0F, 90.0F)
            path.AddArc(rectangle.Right - diameter, rectangle.Y, diameter, diameter, 270.0F, 90.0F)
            path.AddArc(rectangle.Right - diameter, rectangle.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
            path.AddArc(rectangle.X, rectangle.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
            path.CloseFigure()
            g.FillPath(brush, path)
        End Using
    End Sub
End Module
