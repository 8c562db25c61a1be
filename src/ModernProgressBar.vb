' Horizontal progress bar drawn as a 10-pixel rounded track, with a blue fill whose length is
' proportional to Value within Minimum..Maximum. Setting Value clamps it to the current range and
' repaints. Minimum and Maximum are plain properties that neither re-clamp the stored value nor
' repaint.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class ModernProgressBar
    Inherits Control

    Public Property Maximum As Integer = 100
    Public Property Minimum As Integer = 0
    Public Property Value As Integer
        Get
            Return Me.storedValue
        End Get
        Set(newValue As Integer)
            ' Clamp example: with a 0..100 range, setting 150 stores 100 and setting -5 stores 0.
            Me.storedValue = Math.Max(Minimum, Math.Min(Maximum, newValue))
            Me.Invalidate()
        End Set
    End Property
    Private storedValue As Integer

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.Height = 12
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Theme.Paper)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim track As New RectangleF(0, Math.Max(0, (Me.Height - 10) \ 2), Math.Max(1, Me.Width - 1), 10)
        Using path = UiPainting.RoundedRectangle(track, 5.0F)
            Using b As New SolidBrush(Theme.Outline)
                e.Graphics.FillPath(b, path)
            End Using
        End Using

        ' The divisor is at least 1, so an empty or inverted range cannot divide by zero. For
        ' example, Value 30 in 0..120 gives 0.25, so a 201-wide control has a 200-pixel track and
        ' fills 50 pixels.
        Dim fraction As Single = CSng((Me.Value - Me.Minimum) / Math.Max(1, Me.Maximum - Me.Minimum))
        ' Zero progress draws no fill. Any positive fraction draws at least 1 pixel.
        If fraction > 0 Then
            Using path = UiPainting.RoundedRectangle(New RectangleF(track.X, track.Y, Math.Max(1, track.Width * fraction), track.Height), 5.0F)
                Using b As New SolidBrush(Theme.Blue)
                    e.Graphics.FillPath(b, path)
                End Using
            End Using
        End If
    End Sub
End Class
