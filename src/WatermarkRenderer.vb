' Draws the text watermark into transparent 32-bit bitmaps and previews it on a Graphics surface.
' CreateTiledBitmap draws a corner label for Basic, or a rotated staggered grid of text pairs,
' with a large centred line added for Strong. CreateMotionBadge draws a small rounded label. For
' the Wave effect, DrawLetterLayer splits text with WaveTextElements, caches glyph offsets and
' draws only one group of glyphs per bitmap, so each layer can be shifted on its own. DrawPreview
' combines these at a fixed 1.5 s moment.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Text

Public NotInheritable Class WatermarkRenderer
    ''' <summary>
    ''' One text element of a string and its x offset from the string's start, measured once and
    ''' reused at every tile.
    ''' </summary>
    Private NotInheritable Class WaveGlyph
        Public Value As String
        Public Offset As Single
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Scales so the longer side is at most 1920 without enlarging, keeping aspect: 3840×2160
    ''' becomes 1920×1080 and 1280×720 is unchanged. Each side is at least 2.
    ''' </summary>
    Public Shared Function CanvasSize(sourceWidth As Integer, sourceHeight As Integer) As Size
        If sourceWidth <= 0 OrElse sourceHeight <= 0 Then Throw New ArgumentOutOfRangeException("잘못된 영상 크기")
        Dim longest = Math.Max(sourceWidth, sourceHeight)
        Dim scale = Math.Min(1R, 1920R / longest)
        Return New Size(Math.Max(2, CInt(Math.Round(sourceWidth * scale))),
                        Math.Max(2, CInt(Math.Round(sourceHeight * scale))))
    End Function

    ''' <summary>
    ''' The caller owns the returned bitmap, which is disposed here only when drawing throws. A
    ''' waveGroupIndex of -1 draws whole strings, while 0 or more draws only that group's glyphs.
    ''' </summary>
    Public Shared Function CreateTiledBitmap(width As Integer, height As Integer,
                                             options As WatermarkOptions, exportId As String,
                                             Optional edgePadding As Integer = 0,
                                             Optional waveGroupIndex As Integer = -1,
                                             Optional waveGroupCount As Integer = 1) As Bitmap
        Dim bmp = New Bitmap(width, height, PixelFormat.Format32bppArgb)
        ' Layouts are cached per call, keyed by font and text, since the same strings repeat at
        ' every grid cell.
        Dim waveLayouts = New Dictionary(Of String, List(Of WaveGlyph))(StringComparer.Ordinal)
        Try
            Using g = Drawing.Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                Dim alpha = AlphaOf(options.OpacityPercent)
                ' Font height is width/45 pixels clamped to 15–34, so a 900-wide canvas gets 20
                ' and anything 1530 wide or more gets 34.
                Dim fontSize = CSng(Math.Max(15R, Math.Min(34R, width / 45R)))
                Dim mainText = options.Text.Trim().Normalize(NormalizationForm.FormC)
                If options.Mode = WatermarkMode.Basic Then
                    Using basicFont = New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
                        Dim size = g.MeasureString(mainText, basicFont)
                        ' Basic puts the label at the bottom-right, 28 and 26 pixels in from the
                        ' padded edge, but never less than 10 pixels from the top or left.
                        Dim x = Math.Max(10.0F, CSng(width - edgePadding) - size.Width - 28.0F)
                        Dim y = Math.Max(10.0F, CSng(height - edgePadding) - size.Height - 26.0F)
                        DrawLetterLayer(g, mainText, basicFont, x, y, alpha, waveGroupIndex, waveGroupCount, waveLayouts)
                    End Using
                    Return bmp
                End If

                Dim lowerText = If(options.ForensicId, "ID " & exportId, "COPYRIGHT PROTECTED")
                Using measureFont = New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
                    Dim mainLength = g.MeasureString(mainText, measureFont).Width
                    ' Text wider than 39% of the canvas shrinks proportionally, with a floor of
                    ' 12. At width 1000, a 500-pixel string at size 22 scales by 390/500 to about
                    ' 17.2.
                    If mainLength > width * 0.39R Then fontSize = CSng(Math.Max(12R, fontSize * (width * 0.39R / mainLength)))
                End Using
                Using mainFont = New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Pixel),
                      subFont = New Font("Segoe UI", Math.Max(10.0F, fontSize * 0.53F), FontStyle.Regular, GraphicsUnit.Pixel)
                    Dim textWidth = Math.Max(g.MeasureString(mainText, mainFont).Width,
                                             g.MeasureString(lowerText, subFont).Width)
                    ' DensityPercent is clamped to 25–250 and inverted, so 200% halves the spacing
                    ' and 25% quadruples it.
                    Dim density = 100R / Math.Max(25, Math.Min(250, options.DensityPercent))
                    ' With textWidth 300, fontSize 34 and density 0.5, gapX = ceil(436·0.5) = 218
                    ' and gapY = ceil(132.6·0.5) = 67.
                    Dim gapX = Math.Max(54, CInt(Math.Ceiling(Math.Max(140.0F, textWidth + fontSize * 4.0F) * density)))
                    Dim gapY = Math.Max(35, CInt(Math.Ceiling(Math.Max(88.0F, fontSize * 3.9F) * density)))
                    ' Cells span minus to plus the canvas diagonal around the rotated centre, so
                    ' the rotated grid still reaches every corner.
                    Dim diagonal = CInt(Math.Ceiling(Math.Sqrt(CDbl(width) * width + CDbl(height) * height)))
                    Dim state = g.Save()
                    g.TranslateTransform(width / 2.0F, height / 2.0F)
                    g.RotateTransform(-24.0F)
                    Dim row = 0
                    For y = -diagonal To diagonal Step gapY
                        ' Odd rows shift by half a column, staggering the grid.
                        Dim rowOffset = If(row Mod 2 = 0, 0, gapX \ 2)
                        For x = -diagonal To diagonal Step gapX
                            Dim drawX = CSng(x + rowOffset)
                            Dim drawY = CSng(y)
                            DrawLetterLayer(g, mainText, mainFont, drawX, drawY, alpha, waveGroupIndex, waveGroupCount, waveLayouts)
                            ' The lower line sits 8 pixels right and one font height plus 3 pixels
                            ' down, at 90% of the alpha.
                            DrawLetterLayer(g, lowerText, subFont, drawX + 8.0F, drawY + fontSize + 3.0F, Math.Min(255, CInt(Math.Round(alpha * 0.9R))), waveGroupIndex, waveGroupCount, waveLayouts)
                        Next
                        row += 1
                    Next
                    g.Restore(state)
                End Using

                ' Strong adds one large line centred at −19°, sized width/20 within 24–75, at
                ' 1.35× alpha capped at 190.
                If options.Mode = WatermarkMode.Strong Then
                    Using diagonalFont = New Font("Segoe UI", CSng(Math.Max(24R, Math.Min(75R, width / 20R))), FontStyle.Bold, GraphicsUnit.Pixel)
                        Dim size = g.MeasureString(mainText, diagonalFont)
                        Dim state = g.Save()
                        g.TranslateTransform(width / 2.0F, height / 2.0F)
                        g.RotateTransform(-19.0F)
                        DrawLetterLayer(g, mainText, diagonalFont, -size.Width / 2.0F, -size.Height / 2.0F, Math.Min(190, CInt(Math.Round(alpha * 1.35R))), waveGroupIndex, waveGroupCount, waveLayouts)
                        g.Restore(state)
                    End Using
                End If
            End Using
            Return bmp
        Catch
            bmp.Dispose()
            Throw
        End Try
    End Function

    Public Shared Function CreateMotionBadge(videoWidth As Integer, videoHeight As Integer,
                                             options As WatermarkOptions, exportId As String) As Bitmap
        ' Badge width is 32% of the video width within 140–640, and height is 20% of that, at
        ' least 42; a 1920-wide video gives 614×123.
        Dim badgeWidth = Math.Max(140, Math.Min(640, CInt(Math.Round(videoWidth * 0.32R))))
        Dim badgeHeight = Math.Max(42, CInt(Math.Round(badgeWidth * 0.2R)))
        Dim bmp = New Bitmap(badgeWidth, badgeHeight, PixelFormat.Format32bppArgb)
        Try
            Using g = Drawing.Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                Dim alpha = AlphaOf(options.OpacityPercent)
                ' The backdrop alpha is the base alpha capped at 85, with a corner radius of 18%
                ' of the badge height.
                Using shade = New SolidBrush(Color.FromArgb(Math.Min(85, alpha), 0, 0, 0))
                    GraphicsExt.FillRoundedRectangle(g, shade, New RectangleF(1, 1, badgeWidth - 2, badgeHeight - 2), CSng(badgeHeight * 0.18R))
                End Using
                Dim primary = options.Text.Trim()
                Dim detail = If(options.ForensicId, "ID " & exportId, "MOTION TRACK")
                Dim size = CSng(Math.Max(11R, Math.Min(25R, badgeWidth / 21R)))
                Using measureFont = New Font("Segoe UI", size, FontStyle.Bold, GraphicsUnit.Pixel)
                    Dim primaryWidth = g.MeasureString(primary, measureFont).Width
                    ' The title font shrinks until the title fits within the badge width minus 20
                    ' pixels, never below 9.
                    If primaryWidth > badgeWidth - 20 Then
                        size = CSng(Math.Max(9R, size * (badgeWidth - 20R) / primaryWidth))
                    End If
                End Using
                Using primaryFont = New Font("Segoe UI", size, FontStyle.Bold, GraphicsUnit.Pixel),
                      detailFont = New Font("Segoe UI", Math.Max(9.0F, size * 0.75F), FontStyle.Regular, GraphicsUnit.Pixel)
                    DrawOutlined(g, primary, primaryFont, 10.0F, 5.0F, Math.Min(230, CInt(Math.Round(alpha * 1.4R))))
                    DrawOutlined(g, detail, detailFont, 11.0F, 7.0F + size, Math.Min(230, CInt(Math.Round(alpha * 1.2R))))
                End Using
            End Using
            Return bmp
        Catch
            bmp.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each bitmap is the display size plus EdgePadding on every side, matching the -padding
    ''' offsets WatermarkEffects draws at.
    ''' </summary>
    Public Shared Sub DrawPreview(g As Drawing.Graphics, width As Integer, height As Integer, options As WatermarkOptions)
        Dim padding = WatermarkEffects.EdgePadding(width, height, options.Effect)
        Dim pw = width + padding * 2, ph = height + padding * 2
        If options.Effect = WatermarkEffect.Wave Then
            ' Layer i holds glyphs i, i+12, i+24 and so on, and each layer is drawn with its own
            ' vertical phase.
            For i = 0 To WatermarkEffects.WaveLayerCount - 1
                Using layer = CreateTiledBitmap(pw, ph, options, If(options.ForensicId, "PREVIEW", ""), padding, i, WatermarkEffects.WaveLayerCount)
                    WatermarkEffects.DrawWaveLayer(g, layer, width, height, 1.5R, i)
                End Using
            Next
        Else
            Using effectBitmap = CreateTiledBitmap(pw, ph, options, If(options.ForensicId, "PREVIEW", ""), padding)
                WatermarkEffects.DrawEffect(g, effectBitmap, width, height, options.Effect, 1.5R)
            End Using
        End If

        If options.TrackMotion Then
            Using badge = CreateMotionBadge(width, height, options, "PREVIEW")
                g.DrawImageUnscaled(badge, (width - badge.Width) \ 2, (height - badge.Height) \ 2)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Maps 0–100 to 0–255 with clamping: 40% gives 102.
    ''' </summary>
    Private Shared Function AlphaOf(percent As Integer) As Integer
        Return Math.Max(0, Math.Min(255, CInt(Math.Round(percent * 2.55R))))
    End Function

    ''' <summary>
    ''' Splits FormC-normalised text into .NET text elements, then merges further. An element ending
    ''' in U+200D joins the next, an isModifier code point joins the previous, and isRegional code
    ''' points pair up.
    ''' </summary>
    Public Shared Function WaveTextElements(value As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim enumerator = StringInfo.GetTextElementEnumerator(value.Normalize(NormalizationForm.FormC))
        Dim joinNext = False
        Dim regionalState = 0
        Do While enumerator.MoveNext()
            Dim element = enumerator.GetTextElement()
            Dim code = Char.ConvertToUtf32(element, 0)
            Dim isRegional = code >= &H1F1E6 AndAlso code <= &H1F1FF
            Dim isModifier = code = &H200D OrElse
                code >= &H1F3FB AndAlso code <= &H1F3FF OrElse
                code >= &HE0020 AndAlso code <= &HE007F OrElse
                code >= &HFE00 AndAlso code <= &HFE0F
            Dim joinPrevious = result.Count > 0 AndAlso (joinNext OrElse isModifier OrElse isRegional AndAlso regionalState = 1)
            If joinPrevious Then
                result(result.Count - 1) &= element
            Else
                result.Add(element)
            End If
            joinNext = element.EndsWith(ChrW(&H200D), StringComparison.Ordinal)
            ' regionalState is 1 after an unpaired regional element and 2 after a completed pair.
            ' Three in a row therefore give A+B, then C starting a new unit.
            regionalState = If(isRegional, If(joinPrevious AndAlso regionalState = 1, 2, 1), 0)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' A negative groupIndex draws the string whole. Otherwise it draws only elements groupIndex,
    ''' groupIndex+groupCount and so on at their cached offsets, so all groups together rebuild the
    ''' string.
    ''' </summary>
    Private Shared Sub DrawLetterLayer(g As Graphics, value As String, font As Font, x As Single, y As Single,
                                       alpha As Integer, groupIndex As Integer, groupCount As Integer,
                                       layouts As Dictionary(Of String, List(Of WaveGlyph)))
        If groupIndex < 0 Then
            DrawOutlined(g, value, font, x, y, alpha)
            Return
        End If
        Using typography = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
            ' MeasureTrailingSpaces makes a space element measure its real width and push later
            ' glyphs along.
            typography.FormatFlags = typography.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            ' Size uses round-trip formatting so fonts differing only slightly in size never share
            ' a layout.
            Dim layoutKey = font.Name & "|" & font.Size.ToString("R", CultureInfo.InvariantCulture) & "|" & font.Style.ToString() & "|" & value
            Dim glyphs As List(Of WaveGlyph) = Nothing
            If Not layouts.TryGetValue(layoutKey, glyphs) Then
                glyphs = New List(Of WaveGlyph)()
                Dim offset = 0.0F
                For Each element In WaveTextElements(value)
                    glyphs.Add(New WaveGlyph With {.Value = element, .Offset = offset})
                    offset += g.MeasureString(element, font, PointF.Empty, typography).Width
                Next
                layouts.Add(layoutKey, glyphs)
            End If
            Using shadow = New SolidBrush(Color.FromArgb(Math.Min(180, CInt(Math.Round(alpha * 0.85R))), 4, 11, 21))
                Using fill = New SolidBrush(Color.FromArgb(alpha, Color.White))
                    ' A groupCount below 1 acts as 1, drawing every glyph.
                    For index = groupIndex To glyphs.Count - 1 Step Math.Max(1, groupCount)
                        Dim glyph = glyphs(index)
                        g.DrawString(glyph.Value, font, shadow, x + glyph.Offset + 1.0F, y + 1.0F, typography)
                        g.DrawString(glyph.Value, font, fill, x + glyph.Offset, y, typography)
                    Next
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a one-pixel dark shadow down and to the right, at 85% of alpha capped at 180, beneath
    ''' a white fill.
    ''' </summary>
    Private Shared Sub DrawOutlined(g As Graphics, value As String, font As Font, x As Single, y As Single, alpha As Integer)
        Using shadow = New SolidBrush(Color.FromArgb(Math.Min(180, CInt(Math.Round(alpha * 0.85R))), 4, 11, 21))
            Using fill = New SolidBrush(Color.FromArgb(alpha, Color.White))
                g.DrawString(value, font, shadow, x + 1.0F, y + 1.0F)
                g.DrawString(value, font, fill, x, y)
            End Using
        End Using
    End Sub
End Class
