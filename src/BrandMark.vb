' Paints the shared logo image as a centered square inside the control. It first clears to the
' parent's background color, or to Theme.Paper when there is no parent, so the margins around the
' square blend in. For example, a 60x49 control draws a 49x49 square at x=5.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class BrandMark
    Inherits Control

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.Size = New Size(49, 49)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(If(Me.Parent Is Nothing, Theme.Paper, Me.Parent.BackColor))
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        Dim side As Integer = Math.Min(Me.Width, Me.Height)
        If side > 0 Then
            e.Graphics.DrawImage(BrandAssets.Logo, New Rectangle((Me.Width - side) \ 2, (Me.Height - side) \ 2, side, side))
        End If
    End Sub
End Class
