' CheckBox shown as a toggle switch on the right, with a wrapping bold title and a smaller, muted
' subtitle on the left. The control keeps its height matched to its text: changes to the width,
' font, text or subtitle all call FitTextHeight. FitTextHeight asks GetPreferredSize for the
' height at the current width and applies it. Painting and measuring share TextWidth and the same
' format flags, so the drawn text fits the measured height.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class ModernSwitch
    Inherits CheckBox

    Public Property Subtitle As String
        Get
            Return Me.subtitleText
        End Get
        Set(value As String)
            Me.subtitleText = If(value, "")
            Me.FitTextHeight()
            Me.Invalidate()
        End Set
    End Property
    Private subtitleText As String = ""

    ''' <summary>
    ''' Reserves room for the switch, scaled up for fonts larger than 9.5 points but never scaled
    ''' down. The text always gets at least 50 pixels. For example, a 300-wide control at 9.5 pt
    ''' leaves 234 pixels for text.
    ''' </summary>
    Private Function TextWidth(availableWidth As Integer) As Integer
        Return Math.Max(50, availableWidth - CInt(66.0F * Math.Max(1.0F, Me.Font.Size / 9.5F)))
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' A zero or negative proposed width falls back to the control's current width.
        Dim targetWidth As Integer = If(proposedSize.Width > 0, proposedSize.Width, Me.Width)
        Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
        Dim titleHeight = TextRenderer.MeasureText(Me.Text, Me.Font, New Size(TextWidth(targetWidth), Integer.MaxValue), flags).Height
        Using smallFont As New Font(Me.Font.FontFamily, Me.Font.Size * 0.874F)
            Dim subtitleHeight = TextRenderer.MeasureText(Me.Subtitle, smallFont, New Size(TextWidth(targetWidth), Integer.MaxValue), flags).Height
            ' The height is the title plus the subtitle plus 20 pixels of padding, but never less
            ' than 56 pixels scaled by font size. That floor is 56 at 9.5 pt and smaller at
            ' smaller sizes, because this scale is not clamped at 1.
            Return New Size(targetWidth, Math.Max(CInt(56.0F * Me.Font.Size / 9.5F), titleHeight + subtitleHeight + 20))
        End Using
    End Function

    Private Sub FitTextHeight()
        ' Before layout gives the control a width, there is nothing meaningful to measure, so the
        ' height is left alone.
        If Me.Width < 1 Then Return
        Dim preferredHeight = Me.GetPreferredSize(New Size(Me.Width, 0)).Height
        ' Setting Height raises OnSizeChanged, which calls back here. The inequality check ends
        ' that loop, because the second pass measures at the same width and gets the same height.
        If Me.Height <> preferredHeight Then Me.Height = preferredHeight
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        Me.FitTextHeight()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        Me.FitTextHeight()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Me.FitTextHeight()
    End Sub

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.AutoSize = False
        Me.Height = 59
        Me.Font = New Font("맑은 고딕", 9.5!, FontStyle.Bold)
        Me.Cursor = Cursors.Hand
        Me.Margin = New Padding(0, 3, 0, 7)
    End Sub

    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Theme.Paper)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim sizeScale As Single = Math.Max(1.0F, Me.Font.Size / 9.5F)
        ' The 46x24 switch (scaled) sits 10 pixels from the right edge and is vertically centered.
        ' It is kept at least 20 pixels from the left and 4 pixels from the top.
        Dim switchLeft = Math.Max(20, Me.Width - CInt(56.0F * sizeScale))
        Dim switchTop = Math.Max(4, (Me.Height - CInt(24.0F * sizeScale)) \ 2)
        Using path = UiPainting.RoundedRectangle(New RectangleF(switchLeft, switchTop, 46.0F * sizeScale, 24.0F * sizeScale), 12.0F * sizeScale)
            Using track As New SolidBrush(If(Me.Checked, Theme.Blue, Color.FromArgb(205, 214, 227))),
                  knob As New SolidBrush(Color.White)
                e.Graphics.FillPath(track, path)
                ' The 18-pixel knob sits 3 pixels in from the track's left end when unchecked, and
                ' is shifted to 24 pixels (scaled) when checked.
                e.Graphics.FillEllipse(knob, If(Me.Checked, switchLeft + 24.0F * sizeScale, switchLeft + 3.0F * sizeScale), switchTop + 3.0F * sizeScale, 18.0F * sizeScale, 18.0F * sizeScale)
            End Using
        End Using

        Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
        Dim titleHeight = TextRenderer.MeasureText(Me.Text, Me.Font, New Size(TextWidth(Me.Width), Integer.MaxValue), flags).Height
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Rectangle(0, 6, TextWidth(Me.Width), titleHeight), Theme.Ink, flags)
        Using smallFont As New Font(Me.Font.FontFamily, Me.Font.Size * 0.874F)
            ' The subtitle starts 4 pixels below the title, which is drawn from y=6. Its box
            ' height leaves a bottom margin and never drops below 1.
            TextRenderer.DrawText(e.Graphics, Me.Subtitle, smallFont, New Rectangle(0, titleHeight + 10, TextWidth(Me.Width), Math.Max(1, Me.Height - titleHeight - 14)), Theme.Muted, flags)
        End Using
    End Sub
End Class
