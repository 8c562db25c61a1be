''' <summary>
''' Pins down pure geometry helpers. VideoInfo swaps width and height for a quarter turn in either
''' direction (90 or -270) but not for 180. CanvasSize scales the long side of 3840x2160 or
''' 2160x3840 down to 1920, keeps the aspect ratio, leaves 640x360 unchanged and rejects a zero
''' side. EdgePadding is 0 for a fixed mark and otherwise depends on frame size: 97 for 1080p, 32
''' for 320x240 and 144 for 4K. WaveTextElements keeps emoji sequences and each flag as single
''' elements.
''' </summary>
Public Class RenderingTests
    <Fact>
    Public Sub QuarterTurnsSwapTheDisplayedSides()
        For Each rotation In {90, -270}
            Dim turned As New VideoInfo With {.Width = 1920, .Height = 1080, .Rotation = rotation}
            Assert.Equal(New Size(1080, 1920), New Size(turned.DisplayWidth, turned.DisplayHeight))
        Next
        Dim upsideDown As New VideoInfo With {.Width = 1920, .Height = 1080, .Rotation = 180}
        Assert.Equal(New Size(1920, 1080), New Size(upsideDown.DisplayWidth, upsideDown.DisplayHeight))
    End Sub

    <Fact>
    Public Sub CanvasCapsTheLongSideAndNeverUpscales()
        Assert.Equal(New Size(1920, 1080), WatermarkRenderer.CanvasSize(3840, 2160))
        Assert.Equal(New Size(1080, 1920), WatermarkRenderer.CanvasSize(2160, 3840))
        Assert.Equal(New Size(640, 360), WatermarkRenderer.CanvasSize(640, 360))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() WatermarkRenderer.CanvasSize(0, 360))
    End Sub

    <Fact>
    Public Sub EdgePaddingIsZeroWhenFixedAndClampedOtherwise()
        Assert.Equal(0, WatermarkEffects.EdgePadding(1920, 1080, WatermarkEffect.Fixed))
        Assert.Equal(97, WatermarkEffects.EdgePadding(1920, 1080, WatermarkEffect.Moving))
        Assert.Equal(32, WatermarkEffects.EdgePadding(320, 240, WatermarkEffect.Wave))
        Assert.Equal(144, WatermarkEffects.EdgePadding(3840, 2160, WatermarkEffect.Wave))
    End Sub

    <Fact>
    Public Sub WaveElementsKeepEmojiSequencesAndFlagsWhole()
        Assert.Equal({"a", "👩‍💻", "b", "🇰🇷", "🇯🇵"}, WatermarkRenderer.WaveTextElements("a👩‍💻b🇰🇷🇯🇵"))
    End Sub
End Class
