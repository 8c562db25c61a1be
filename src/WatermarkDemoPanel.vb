''' <summary>
''' Paints a drawn landscape scene and lays a tiled watermark preview over it, animating it when an
''' animated effect is chosen. OnPaint draws the scene, then calls EnsureOverlay, which rebuilds
''' cached overlay bitmaps only when size or settings change, and hands them to WatermarkEffects
''' with the seconds elapsed since construction. A 75 ms timer only invalidates the panel; it runs
''' while EnableAnimation(True) is set, the effect is not Fixed and the panel is visible. The
''' properties are plain auto-properties, so after changing them callers use RefreshPreview to
''' repaint and to restart or stop the timer.
''' </summary>
Friend NotInheritable Class WatermarkDemoPanel
    Inherits Panel

    Public Property WatermarkCaption As String = "© SAMPLE VIDEO"
    Public Property Strength As Integer = 21
    Public Property ProtectionMode As Integer = 1
    Public Property MovingSubject As Boolean = True
    Public Property ForensicTag As Boolean = True
    Public Property VisualEffect As WatermarkEffect = WatermarkEffect.Fixed
    Public Property Density As Integer = 100

    ''' <summary>
    ''' Started once at construction, so the animation phase keeps advancing even while the timer is
    ''' stopped.
    ''' </summary>
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly animationTimer As New Timer() With {.Interval = 75}
    Private overlayCache As Bitmap
    ''' <summary>
    ''' Filled only for the Wave effect, with WaveLayerCount bitmaps; other effects use
    ''' overlayCache, and DisposeOverlayCache empties both before each rebuild.
    ''' </summary>
    Private ReadOnly waveOverlayCache As New List(Of Bitmap)()
    ''' <summary>
    ''' An empty key never matches a built key, so it forces the next EnsureOverlay call to rebuild.
    ''' </summary>
    Private overlayCacheKey As String = ""
    Private animationPageActive As Boolean = False

    Public Sub EnableAnimation(enabled As Boolean)
        animationPageActive = enabled
        UpdateAnimationTimer()
    End Sub

    Public Sub RefreshPreview()
        overlayCacheKey = ""
        UpdateAnimationTimer()
        Invalidate()
    End Sub

    Private Sub UpdateAnimationTimer()
        ' Stops a Visible change during or after disposal from starting a timer that has already
        ' been disposed.
        If IsDisposed OrElse animationTimer Is Nothing Then
            Return
        End If
        ' The timer runs only when the animation page is active, an animated effect (not Fixed) is
        ' chosen, and the panel is visible.
        If animationPageActive AndAlso VisualEffect <> WatermarkEffect.Fixed AndAlso Visible Then
            animationTimer.Start()
        Else
            animationTimer.Stop()
        End If
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        UpdateAnimationTimer()
    End Sub

    Private Sub EnsureOverlay(overlayWidth As Integer, overlayHeight As Integer)
        ' Raw property values form the key, not the clamped ones, so Strength 150 and 200 count as
        ' different settings even though both render at 100. MovingSubject is left out because it
        ' is drawn separately and not baked into the overlay.
        Dim cacheKey As String = overlayWidth.ToString() & "|" & overlayHeight.ToString() & "|" & WatermarkCaption & "|" & Strength.ToString() & "|" & ProtectionMode.ToString() & "|" & ForensicTag.ToString() & "|" & VisualEffect.ToString() & "|" & Density.ToString()
        ' Wave counts as ready only with every layer present, so a build that failed partway is
        ' retried on the next paint.
        Dim cacheReady As Boolean = If(VisualEffect = WatermarkEffect.Wave, waveOverlayCache.Count = WatermarkEffects.WaveLayerCount, overlayCache IsNot Nothing)
        If cacheReady AndAlso String.Equals(overlayCacheKey, cacheKey, StringComparison.Ordinal) Then
            Return
        End If

        DisposeOverlayCache()
        ' Out-of-range values are clamped: Strength 0 becomes 1, ProtectionMode 5 becomes mode 2,
        ' and Density 10 becomes 25. A blank caption falls back to the default text.
        Dim options As New WatermarkOptions() With {
            .Text = If(String.IsNullOrWhiteSpace(WatermarkCaption), "© SAMPLE VIDEO", WatermarkCaption),
            .OpacityPercent = Math.Max(1, Math.Min(100, Strength)),
            .Mode = CType(Math.Max(0, Math.Min(2, ProtectionMode)), WatermarkMode),
            .Effect = VisualEffect,
            .DensityPercent = Math.Max(25, Math.Min(250, Density)),
            .ForensicId = ForensicTag
        }
        ' The bitmap is larger than the panel by edgePadding on every side; with 400x300 and
        ' padding 20 it is 440x340.
        Dim edgePadding As Integer = WatermarkEffects.EdgePadding(overlayWidth, overlayHeight, VisualEffect)
        If VisualEffect = WatermarkEffect.Wave Then
            For layerIndex As Integer = 0 To WatermarkEffects.WaveLayerCount - 1
                waveOverlayCache.Add(WatermarkRenderer.CreateTiledBitmap(overlayWidth + edgePadding * 2, overlayHeight + edgePadding * 2, options, "PREVIEW", edgePadding, layerIndex, WatermarkEffects.WaveLayerCount))
            Next
        Else
            ' Non-Wave effects pass layer -1 of a total of 1.
            overlayCache = WatermarkRenderer.CreateTiledBitmap(overlayWidth + edgePadding * 2, overlayHeight + edgePadding * 2, options, "PREVIEW", edgePadding, -1, 1)
        End If
        ' Stored only after the build finishes, so an exception leaves the cache not ready and the
        ' next paint tries again.
        overlayCacheKey = cacheKey
    End Sub

    Private Sub DisposeOverlayCache()
        If overlayCache IsNot Nothing Then
            overlayCache.Dispose()
            overlayCache = Nothing
        End If
        For Each overlay As Bitmap In waveOverlayCache
            overlay.Dispose()
        Next
        waveOverlayCache.Clear()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Stopped before disposal so no Tick invalidates the panel while it is being torn
            ' down.
            animationTimer.Stop()
            animationTimer.Dispose()
            DisposeOverlayCache()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New()
        ' Double buffering keeps the 75 ms repaints from flickering. ResizeRedraw repaints on
        ' resize, and the new size changes the cache key, so the overlay is rebuilt.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        BackColor = Color.FromArgb(25, 38, 57)
        MinimumSize = New Size(230, 180)
        AddHandler animationTimer.Tick, Sub(sender As Object, e As EventArgs)
                                            If Not IsDisposed Then
                                                Invalidate()
                                            End If
                                        End Sub
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Kept at 1 or more so the gradient rectangle and the overlay bitmap never get a zero
        ' size.
        Dim areaWidth As Integer = Math.Max(1, Me.Width)
        Dim areaHeight As Integer = Math.Max(1, Me.Height)
        Using bg As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, areaWidth, areaHeight), Color.FromArgb(76, 113, 136), Color.FromArgb(20, 37, 53), 90.0F)
            g.FillRectangle(bg, 0, 0, areaWidth, areaHeight)
        End Using
        Using sunlight As New SolidBrush(Color.FromArgb(128, 226, 202, 160))
            ' Both diameters use the width, so the sun stays round: at 400x300 it sits at (276,
            ' 33) with a diameter of 48.
            g.FillEllipse(sunlight, areaWidth * 0.69F, areaHeight * 0.11F, areaWidth * 0.12F, areaWidth * 0.12F)
        End Using
        Using backRidge As New SolidBrush(Color.FromArgb(75, 101, 110))
            g.FillPolygon(backRidge, New PointF() {New PointF(0, areaHeight * 0.64F), New PointF(areaWidth * 0.16F, areaHeight * 0.44F), New PointF(areaWidth * 0.32F, areaHeight * 0.61F), New PointF(areaWidth * 0.49F, areaHeight * 0.35F), New PointF(areaWidth * 0.71F, areaHeight * 0.65F), New PointF(areaWidth, areaHeight * 0.4F), New PointF(areaWidth, areaHeight), New PointF(0, areaHeight)})
        End Using
        Using middleRidge As New SolidBrush(Color.FromArgb(38, 66, 74))
            g.FillPolygon(middleRidge, New PointF() {New PointF(0, areaHeight * 0.79F), New PointF(areaWidth * 0.2F, areaHeight * 0.65F), New PointF(areaWidth * 0.49F, areaHeight * 0.81F), New PointF(areaWidth * 0.8F, areaHeight * 0.61F), New PointF(areaWidth, areaHeight * 0.75F), New PointF(areaWidth, areaHeight), New PointF(0, areaHeight)})
        End Using
        Using sand As New SolidBrush(Color.FromArgb(173, 147, 133))
            Using shadow As New SolidBrush(Color.FromArgb(41, 47, 61))
                g.FillEllipse(sand, areaWidth * 0.44F, areaHeight * 0.36F, areaWidth * 0.12F, areaHeight * 0.14F)
                g.FillEllipse(shadow, areaWidth * 0.36F, areaHeight * 0.48F, areaWidth * 0.28F, areaHeight * 0.44F)
            End Using
        End Using

        ' Drawn after the scene so the watermark covers it, and before the subject box and tag so
        ' those stay on top.
        EnsureOverlay(areaWidth, areaHeight)
        If VisualEffect = WatermarkEffect.Wave Then
            Dim elapsed As Double = clock.Elapsed.TotalSeconds
            For index As Integer = 0 To waveOverlayCache.Count - 1
                ' Layers are drawn in index order, each with the same elapsed time.
                WatermarkEffects.DrawWaveLayer(g, waveOverlayCache(index), areaWidth, areaHeight, elapsed, index)
            Next
        ElseIf overlayCache IsNot Nothing Then
            WatermarkEffects.DrawEffect(g, overlayCache, areaWidth, areaHeight, VisualEffect, clock.Elapsed.TotalSeconds)
        End If

        If MovingSubject Then
            Using pen As New Pen(Color.FromArgb(180, 113, 235, 197), 1.7F)
                pen.DashStyle = Drawing2D.DashStyle.Dash
                ' Spans 35–65% of the width and 35–93% of the height, so it frames the shadow
                ' ellipse drawn above.
                g.DrawRectangle(pen, CSng(areaWidth * 0.35), CSng(areaHeight * 0.35), CSng(areaWidth * 0.3), CSng(areaHeight * 0.58))
            End Using
        End If

        If ForensicTag Then
            Using tagFont As New Font("Consolas", 8.0F, FontStyle.Bold), tagBrush As New SolidBrush(Color.FromArgb(205, 15, 26, 42))
                ' The width is capped at 158 and shrinks to leave a 10-pixel margin on narrow
                ' panels.
                Dim tag As New Rectangle(10, 10, Math.Min(areaWidth - 20, 158), 28)
                g.FillRectangle(tagBrush, tag)
                TextRenderer.DrawText(g, "ID  ·  UNIQUE CODE", tagFont, tag, Color.FromArgb(177, 240, 225), TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
            End Using
        End If
    End Sub

End Class
