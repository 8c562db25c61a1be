''' <summary>
''' Positions a watermark bitmap over a display area for the Fixed, Moving and Wave effects.
''' EdgePadding is 0 for Fixed and otherwise 9% of the shorter side, clamped to 32–144 pixels;
''' 1920×1080 gives round(97.2) = 97. Every animated position starts at -padding, which centres a
''' bitmap padded by that amount on each side. Moving drifts x by sin(1.15·t) and y by cos(0.83·t),
''' scaled from padding within fixed limits. Wave keeps x fixed and moves y by a sine of layer index
''' and time. DrawEffect draws only wave layer 0.
''' </summary>
Public NotInheritable Class WatermarkEffects
    Public Const WaveLayerCount As Integer = 12
    ' Angular velocity of the wave in radians per second.
    Public Const WaveSpeed As Double = 1.8R
    ' Phase gap between consecutive wave layers in radians (PI / 6, i.e. 30°).
    Public Const WavePhaseStep As Double = Math.PI / 6

    Private Sub New()
    End Sub

    Public Shared Function EdgePadding(width As Integer, height As Integer, effect As WatermarkEffect) As Integer
        If effect = WatermarkEffect.Fixed Then Return 0
        Dim shortSide = Math.Min(width, height)
        Return Math.Max(32, Math.Min(144, CInt(Math.Round(shortSide * 0.09R))))
    End Function

    Public Shared Function WaveAmplitudeX(padding As Integer) As Integer
        Return 0
    End Function

    Public Shared Function WaveAmplitudeY(padding As Integer) As Integer
        ' Between 4 and 12 pixels; padding 97 gives round(11.64) = 12.
        Return Math.Max(4, Math.Min(12, CInt(Math.Round(padding * 0.12R))))
    End Function

    Public Shared Function MovingAmplitudeX(padding As Integer) As Integer
        Return Math.Max(4, Math.Min(45, CInt(Math.Round(padding * 0.55R))))
    End Function

    Public Shared Function MovingAmplitudeY(padding As Integer) As Integer
        Return Math.Max(4, Math.Min(36, CInt(Math.Round(padding * 0.45R))))
    End Function

    Public Shared Function MovingX(padding As Integer, seconds As Double) As Integer
        Return -padding + CInt(Math.Round(MovingAmplitudeX(padding) * Math.Sin(seconds * 1.15R)))
    End Function

    Public Shared Function MovingY(padding As Integer, seconds As Double) As Integer
        Return -padding + CInt(Math.Round(MovingAmplitudeY(padding) * Math.Cos(seconds * 0.83R)))
    End Function

    Public Shared Function WaveX(padding As Integer, seconds As Double, layerIndex As Integer) As Integer
        Return -padding
    End Function

    Public Shared Function WaveY(padding As Integer, seconds As Double, layerIndex As Integer) As Integer
        Return -padding + CInt(Math.Round(WaveAmplitudeY(padding) * Math.Sin(layerIndex * WavePhaseStep - seconds * WaveSpeed)))
    End Function

    Public Shared Sub DrawWaveLayer(g As Drawing.Graphics, artwork As Drawing.Image, displayWidth As Integer,
                                    displayHeight As Integer, seconds As Double, layerIndex As Integer)
        If artwork Is Nothing Then Return
        Dim padding = EdgePadding(displayWidth, displayHeight, WatermarkEffect.Wave)
        g.DrawImageUnscaled(artwork, WaveX(padding, seconds, layerIndex), WaveY(padding, seconds, layerIndex))
    End Sub

    Public Shared Sub DrawEffect(g As Drawing.Graphics, artwork As Drawing.Image, displayWidth As Integer,
                                 displayHeight As Integer, effect As WatermarkEffect, seconds As Double)
        If artwork Is Nothing Then Return
        Dim padding = EdgePadding(displayWidth, displayHeight, effect)
        Select Case effect
            Case WatermarkEffect.Fixed
                g.DrawImageUnscaled(artwork, 0, 0)
            Case WatermarkEffect.Moving
                g.DrawImageUnscaled(artwork, MovingX(padding, seconds), MovingY(padding, seconds))
            Case WatermarkEffect.Wave
                DrawWaveLayer(g, artwork, displayWidth, displayHeight, seconds, 0)
        End Select
    End Sub
End Class
