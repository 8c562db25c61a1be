''' <summary>
''' Panel that paints itself as a rounded card with a configurable fill, outline and corner radius.
''' All drawing happens in OnPaintBackground, so child controls render on top of the card. The area
''' outside the rounded corners is cleared to the parent's color when it is opaque, and to
''' Theme.Canvas otherwise.
''' </summary>
Friend NotInheritable Class ModernCard
    Inherits Panel

    Public Property FillColor As Color = Theme.Paper
    Public Property StrokeColor As Color = Theme.Outline
    Public Property CornerRadius As Single = 13.0F

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.BackColor = Color.Transparent
        Me.Padding = New Padding(18)
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Dim canvas As Color = Theme.Canvas
        If Me.Parent IsNot Nothing AndAlso Me.Parent.BackColor.A = 255 Then canvas = Me.Parent.BackColor
        e.Graphics.Clear(canvas)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' RoundedRectangle caps the radius at half the shorter side, so a large CornerRadius on a
        ' short card gives a pill shape instead of overlapping corners.
        Using path = UiPainting.RoundedRectangle(New RectangleF(0.5F, 0.5F, Math.Max(1.0F, Me.Width - 1.5F), Math.Max(1.0F, Me.Height - 1.5F)), Me.CornerRadius)
            Using fill As New SolidBrush(Me.FillColor)
                Using stroke As New Pen(Me.StrokeColor, 1.0F)
                    e.Graphics.FillPath(fill, path)
                    e.Graphics.DrawPath(stroke, path)
                End Using
            End Using
        End Using
    End Sub
End Class
