' Turns a source video into an MP4 with a visible tiled watermark, an optional motion-following
' badge and an optional hidden signal blended into the pixels. ProcessVideo validates the inputs,
' probes the video, renders the overlay images as PNG files into a private temporary folder, then
' builds an FFmpeg filter graph and command line that read those files by bare name. Encode runs
' FFmpeg, turns its progress output into percentages, and keeps the last error lines. The result
' is hashed, renamed from a working name to its final name and recorded. The input order in
' BuildArguments and the input indexes in CreateFilterGraph must stay in step.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Only shared members; the private constructor keeps the class from being instantiated.
''' </summary>
Public NotInheritable Class ExportService
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reports progress on a 0–100 scale: 0 for overlay images, 1–15 for motion analysis, up to 98
    ''' for encoding, 99 for hashing and 100 when done. Cancellation is checked between stages and
    ''' also kills FFmpeg while it runs.
    ''' </summary>
    Public Shared Function ProcessVideo(sourceFile As String,
                                        options As WatermarkOptions,
                                        ct As Threading.CancellationToken,
                                        progress As IProgress(Of ExportProgress)) As ExportResult
        ct.ThrowIfCancellationRequested()
        If Not IO.File.Exists(sourceFile) Then Throw New IO.FileNotFoundException("원본 동영상을 찾을 수 없습니다.", sourceFile)
        If String.IsNullOrWhiteSpace(options.Text) Then Throw New ArgumentException("워터마크 문구를 입력하세요.")
        If options.OpacityPercent < 1 OrElse options.OpacityPercent > 100 Then Throw New ArgumentOutOfRangeException(NameOf(options.OpacityPercent))
        If options.DensityPercent < 25 OrElse options.DensityPercent > 250 Then Throw New ArgumentOutOfRangeException(NameOf(options.DensityPercent))
        If Not [Enum].IsDefined(GetType(WatermarkEffect), options.Effect) Then Throw New ArgumentException("알 수 없는 워터마크 효과입니다.")

        If Not IO.File.Exists(options.FfmpegPath) OrElse Not IO.File.Exists(options.FfprobePath) Then
            Throw New IO.FileNotFoundException("FFmpeg 또는 FFprobe 실행 파일을 찾지 못했습니다.")
        End If

        ' The export ID is drawn before probing so that the overlay images, the output name, the
        ' metadata and the history entry all carry the same value.
        IO.Directory.CreateDirectory(options.OutputDirectory)
        Dim exportId = HistoryRepository.NewExportId()
        Dim info = FfmpegTools.Probe(options.FfprobePath, sourceFile, ct)
        ' Hidden-signal checks run before any file is written, so an unsupported video fails
        ' without leaving a work folder behind.
        If options.HiddenSignal Then InvisibleWatermark.ValidateVideo(info)
        Dim outputPath = GetOutputPath(sourceFile, options.OutputDirectory, exportId)
        ' The encoder writes to this working name and only a finished, hashed file is moved to
        ' outputPath, so a failed run never leaves a half-written file under the final name.
        Dim tempOutput = outputPath & ".working.mp4"
        Dim signalKey = If(options.HiddenSignal, InvisibleWatermark.NewKey(), "")
        ' Odd sizes are rounded up to the next even number (1081 becomes 1082), matching the
        ' pad=ceil(iw/2)*2 step in the filter graph, so the signal image is the same size as the
        ' padded frame it is blended onto.
        Dim evenWidth = info.DisplayWidth + (info.DisplayWidth Mod 2)
        Dim evenHeight = info.DisplayHeight + (info.DisplayHeight Mod 2)
        ' A fresh GUID folder per call keeps concurrent exports from overwriting each other's
        ' tile.png, badge.png, signal.png or motion.cmd, which FFmpeg opens by bare name.
        Dim workDir = IO.Path.Combine(IO.Path.GetTempPath(), "VideoWatermarkPRO", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(workDir)

        Try
            If options.HiddenSignal Then
                Using signal = InvisibleWatermark.CreateSignalBitmap(evenWidth, evenHeight, signalKey)
                    signal.Save(IO.Path.Combine(workDir, "signal.png"), ImageFormat.Png)
                End Using
            End If
            Report(progress, 0, $"워터마크 이미지 생성 중... ({options.Effect.ToString()}, 밀도 {options.DensityPercent.ToString()}%)")
            ' The canvas extends past the frame by edgePadding on every side so the Moving and
            ' Wave effects can shift it without exposing uncovered edges; the filter graph offsets
            ' it back by the same amount.
            Dim edgePadding = WatermarkEffects.EdgePadding(info.DisplayWidth, info.DisplayHeight, options.Effect)
            Dim canvasW = info.DisplayWidth + 2 * edgePadding
            Dim canvasH = info.DisplayHeight + 2 * edgePadding
            Dim canvasSize = WatermarkRenderer.CanvasSize(canvasW, canvasH)
            ' The padding is scaled to the rendered canvas. For example, edgePadding 100, canvasW
            ' 2120 and a canvas width of 1060 give 50.
            Dim scaledPadding = CInt(edgePadding * CDbl(canvasSize.Width) / canvasW)
            ' Wave effect: pre-render 12 animated frames (one per 30° phase step).
            If options.Effect = WatermarkEffect.Wave Then
                For phaseStep As Integer = 0 To WatermarkEffects.WaveLayerCount - 1
                    ct.ThrowIfCancellationRequested()
                    Using bmp = WatermarkRenderer.CreateTiledBitmap(canvasSize.Width, canvasSize.Height, options, exportId,
                                                                    scaledPadding, phaseStep, WatermarkEffects.WaveLayerCount)
                        bmp.Save(IO.Path.Combine(workDir, "wave_" & phaseStep.ToString(CultureInfo.InvariantCulture) & ".png"),
                                 ImageFormat.Png)
                    End Using
                Next
            Else
                ' Passes -1 and 1 in the two slots that the wave loop fills with a phase step and
                ' the layer count.
                Using tileBitmap = WatermarkRenderer.CreateTiledBitmap(canvasSize.Width, canvasSize.Height, options,
                                                                       exportId, scaledPadding, -1, 1)
                    tileBitmap.Save(IO.Path.Combine(workDir, "tile.png"), ImageFormat.Png)
                End Using
            End If

            If options.TrackMotion Then
                Report(progress, 1, "동영상 움직임 분석 중 (AI 객체 인식 아님)...")
                ' Analysis progress is mapped onto 0–15, so a fraction of 0.4 reports 6%.
                Dim positions = MotionTracker.Analyze(options.FfmpegPath, sourceFile,
                                                      options.MotionSamplesPerSecond,
                                                       info.DurationSeconds,
                                                      ct,
                                                      Sub(fraction) Report(progress, fraction * 15, "움직임 분석 중 " & (fraction * 100).ToString("F0") & "%"))
                Dim detectedCount = 0
                For Each point In positions
                    If point.Detected Then detectedCount += 1
                Next
                ' positions.Count and the detected count are shown to the user only;
                ' WriteMoveCommands uses every point, detected or not.
                Report(progress, 15, String.Format(CultureInfo.InvariantCulture, "움직임 분석 완료: {0} 프레임 / 움직임 감지 {1}회", positions.Count, detectedCount))
                Using badgeBitmap = WatermarkRenderer.CreateMotionBadge(info.DisplayWidth, info.DisplayHeight, options, exportId)
                    badgeBitmap.Save(IO.Path.Combine(workDir, "badge.png"), ImageFormat.Png)
                    ' The badge size is read from the rendered bitmap so the move commands center
                    ' the real badge image.
                    WriteMoveCommands(IO.Path.Combine(workDir, "motion.cmd"), positions, info, badgeBitmap.Size)
                End Using
            End If

            Dim filterGraph = CreateFilterGraph(info, options)

            ct.ThrowIfCancellationRequested()
            ' Starts at 15 after motion analysis, otherwise at 1, which is the same baseline
            ' Encode uses for its percentages.
            Report(progress, If(options.TrackMotion, 15, 1), "FFmpeg 인코딩 시작...")
            Dim args = BuildArguments(sourceFile, tempOutput, options, exportId, filterGraph)
            Encode(options.FfmpegPath, args, workDir, info.DurationSeconds, options.TrackMotion, ct, progress)
            ct.ThrowIfCancellationRequested()
            ' A missing or zero-length working file is treated as a failure even when FFmpeg
            ' exited with code 0.
            If Not IO.File.Exists(tempOutput) OrElse New IO.FileInfo(tempOutput).Length = 0 Then Throw New IO.IOException("인코딩 결과 파일이 비어 있습니다.")
            Report(progress, 99, "결과 파일 SHA-256 계산 중...")
            Dim hash = HashFile(tempOutput, ct)
            ct.ThrowIfCancellationRequested()
            ' The signal record is saved with the hash of the encoded file, before the rename and
            ' before the sidecar and history writes.
            If options.HiddenSignal Then InvisibleWatermark.SaveRecord(exportId, evenWidth, evenHeight, signalKey, hash)
            IO.File.Move(tempOutput, outputPath)
            Dim sidecar = outputPath & ".watermark.txt"
            ' Once the move has succeeded the video is kept. A failure writing the sidecar or
            ' history is reported as an IOException that names the saved output path, instead of
            ' discarding the file.
            Try
                HistoryRepository.WriteSidecar(sidecar, exportId, options, sourceFile, outputPath, hash, info.DisplayWidth, info.DisplayHeight)
                If options.ForensicId OrElse options.HiddenSignal Then
                    HistoryRepository.Append(exportId, options.Recipient, sourceFile, outputPath, hash)
                End If
            Catch ex As Exception
                Report(progress, 99, "영상 저장 완료 / 식별 기록 저장 오류: " & ex.Message)
                Throw New IO.IOException("영상 파일은 저장됐지만 추적 기록 저장에 실패했습니다. 결과 경로: " & outputPath &
                                      Environment.NewLine & ex.Message, ex)
            End Try
            Report(progress, 100, "완료: " & IO.Path.GetFileName(outputPath))
            Return New ExportResult With {.OutputPath = outputPath, .ExportId = exportId, .HashSha256 = hash}
        Finally
            ' Runs on success and failure alike; after a successful move the working file is gone
            ' and this does nothing, otherwise it removes a partial encode. Cleanup errors are
            ' ignored so they cannot hide the original exception.
            SafeDelete(tempOutput)
            Try
                If IO.Directory.Exists(workDir) Then IO.Directory.Delete(workDir, True)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Writes an FFmpeg sendcmd script that moves the overlay named "track" to each sampled
    ''' position. Example: XRatio 0.5, width 1920 and a 200-pixel badge give x = 960 − 100 = 860.
    ''' </summary>
    Private Shared Sub WriteMoveCommands(filePath As String,
                                         positions As List(Of TrackPoint),
                                         info As VideoInfo,
                                         badgeSize As Size)
        Using writer As New IO.StreamWriter(filePath, False, New UTF8Encoding(False))
            ' MinValue sentinels force both an x and a y command for the first point.
            Dim previousX = Integer.MinValue
            Dim previousY = Integer.MinValue
            For Each point In positions
                Dim x = CInt(point.XRatio * info.DisplayWidth - badgeSize.Width / 2R)
                Dim y = CInt(point.YRatio * info.DisplayHeight - badgeSize.Height / 2R)
                ' Clamps to 0..width−badge, and to 0 when the badge is wider than the frame.
                ' XRatio 0.99 at 1920 gives 1801, which is clamped to 1720.
                x = Math.Max(0, Math.Min(Math.Max(0, info.DisplayWidth - badgeSize.Width), x))
                y = Math.Max(0, Math.Min(Math.Max(0, info.DisplayHeight - badgeSize.Height), y))
                Dim timestamp = point.TimeSeconds.ToString("F3", CultureInfo.InvariantCulture)
                ' A command is written only when the coordinate changes, which keeps the script
                ' short while the subject is still.
                If x <> previousX Then
                    writer.WriteLine(timestamp & " [enter] overlay@track x " & x.ToString(CultureInfo.InvariantCulture) & ";")
                    previousX = x
                End If
                If y <> previousY Then
                    writer.WriteLine(timestamp & " [enter] overlay@track y " & y.ToString(CultureInfo.InvariantCulture) & ";")
                    previousY = y
                End If
            Next
        End Using
    End Sub

    ' --- 필터 그래프 생성 ---
    Private Shared Function CreateFilterGraph(info As VideoInfo, options As WatermarkOptions) As String
        ' Builds one filter_complex string. Input 0 is the source, inputs 1..tileCount are the
        ' tiles, then the badge and then the signal follow if enabled, which is the same order in
        ' which BuildArguments adds its -i options.
        Dim width = info.DisplayWidth
        Dim height = info.DisplayHeight
        Dim edgePadding = WatermarkEffects.EdgePadding(width, height, options.Effect)
        Dim invariant = CultureInfo.InvariantCulture
        Dim sb As New StringBuilder()
        sb.Append("[0:v]setpts=PTS-STARTPTS,format=rgba[base];")

        Dim tileCount = If(options.Effect = WatermarkEffect.Wave, WatermarkEffects.WaveLayerCount, 1)
        For i = 0 To tileCount - 1
            Dim tile = If(options.Effect = WatermarkEffect.Wave, "wave_tile_" & i.ToString(invariant), "tile")
            ' Each tile is scaled from the reduced render size back to the padded canvas size,
            ' width + 2·edgePadding by height + 2·edgePadding.
            sb.Append("[").Append((i + 1).ToString(invariant)).Append(":v]format=rgba,scale=")
            sb.Append((width + 2 * edgePadding).ToString(invariant)).Append(":").Append((height + 2 * edgePadding).ToString(invariant))
            sb.Append(":flags=bicubic,setsar=1,setpts=PTS-STARTPTS[").Append(tile).Append("];")
        Next

        Select Case options.Effect
            Case WatermarkEffect.Fixed
                ' The Fixed tile is placed at 0,0 on the padded canvas, so its edgePadding border
                ' hangs off the right and bottom.
                sb.Append("[base][tile]overlay=x=0:y=0:shortest=1:format=auto[marked];")
            Case WatermarkEffect.Moving
                ' The canvas sits at −edgePadding and swings by sine and cosine terms of different
                ' frequencies, so the path does not settle into a simple back-and-forth line.
                Dim amplitudeX = WatermarkEffects.MovingAmplitudeX(edgePadding)
                Dim amplitudeY = WatermarkEffects.MovingAmplitudeY(edgePadding)
                sb.Append("[base][tile]overlay=x='-").Append(edgePadding.ToString(invariant))
                sb.Append("+").Append(amplitudeX.ToString(invariant)).Append("*sin(t*1.15)':y='-")
                sb.Append(edgePadding.ToString(invariant)).Append("+").Append(amplitudeY.ToString(invariant))
                sb.Append("*cos(t*0.83)':eval=frame:shortest=1:format=auto[marked];")
            Case WatermarkEffect.Wave
                Dim ampY = WatermarkEffects.WaveAmplitudeY(edgePadding)
                Dim freqStr = WatermarkEffects.WaveSpeed.ToString("0.00", invariant)
                Dim dPhaseStr = WatermarkEffects.WavePhaseStep.ToString("R", invariant)
                Dim waveCurrent = "base"
                ' Chains the layers: with three layers the chain is base → wave_out_0 → wave_out_1
                ' → marked. Each layer i is shifted vertically by round(ampY·sin(i·phaseStep −
                ' t·speed)), so neighbouring layers move out of step and form a travelling wave.
                For waveIndex = 0 To WatermarkEffects.WaveLayerCount - 1
                    Dim waveStep = waveIndex.ToString(invariant)
                    Dim waveNext = If(waveIndex = WatermarkEffects.WaveLayerCount - 1, "marked", "wave_out_" & waveStep)
                    sb.Append("[").Append(waveCurrent).Append("][wave_tile_").Append(waveStep)
                    sb.Append("]overlay=x=-").Append(edgePadding.ToString(invariant))
                    sb.Append(":y='-").Append(edgePadding.ToString(invariant)).Append("+round(")
                    sb.Append(ampY.ToString(invariant)).Append("*sin(")
                    sb.Append(waveStep).Append("*").Append(dPhaseStr).Append(
                        "-t*").Append(freqStr)
                    sb.Append("))':eval=frame:shortest=1:format=auto[").Append(waveNext).Append("];")
                    waveCurrent = waveNext
                Next
        End Select

        If options.TrackMotion Then
            sb.Append("[marked]sendcmd=f=motion.cmd[tracked];")
            ' The badge input follows the last tile, so it is 2 for one tile and WaveLayerCount +
            ' 1 for Wave.
            Dim badgeInput = tileCount + 1
            sb.Append("[").Append(badgeInput.ToString(invariant)).Append(":v]format=rgba,setpts=PTS-STARTPTS[badge];")
            ' The @track instance name is what the overlay@track commands in motion.cmd address.
            sb.Append("[tracked][badge]overlay@track=x=0:y=0:eval=frame:shortest=1:format=auto[visible];")
        Else
            sb.Append("[marked]null[visible];")
        End If

        If options.HiddenSignal Then
            ' The signal is the last input, one past the badge when motion tracking is on.
            Dim signalInput = tileCount + If(options.TrackMotion, 2, 1)
            sb.Append("[visible]pad=ceil(iw/2)*2:ceil(ih/2)*2,format=rgb24[signal_base];")
            sb.Append("[").Append(signalInput.ToString(invariant)).Append(":v]format=rgb24,setpts=PTS-STARTPTS[signal];")
            ' A signal pixel of 128 leaves the frame unchanged; 130 adds 2 and 120 subtracts 8,
            ' with the result clipped to 0..255.
            sb.Append("[signal_base][signal]blend=all_expr='clip(A+B-128,0,255)':shortest=1,format=yuv420p[vout]")
        Else
            sb.Append("[visible]format=yuv420p,pad=ceil(iw/2)*2:ceil(ih/2)*2[vout]")
        End If
        ' Any line breaks are removed so the graph passes to FFmpeg as a single quoted argument.
        Return sb.ToString().Replace(Environment.NewLine, String.Empty)
    End Function

    ' --- FFmpeg 인수 생성 ---
    Private Shared Function BuildArguments(input As String, tempOutput As String, options As WatermarkOptions,
                                           id As String, filterGraph As String) As String
        If String.IsNullOrWhiteSpace(filterGraph) Then Throw New ArgumentException("인코딩 필터 그래프가 비어 있습니다.", NameOf(filterGraph))
        ' -progress pipe:2 puts key=value progress lines on stderr, which is the only stream
        ' Encode reads; -y lets FFmpeg overwrite the working file.
        Dim sb As New StringBuilder("-hide_banner -nostdin -loglevel error -stats_period 0.5 -progress pipe:2 -y ")
        sb.Append("-i ").Append(FfmpegTools.QuotePath(input)).Append(" ")
        If options.Effect = WatermarkEffect.Wave Then
            ' Pre-rendered wave frames: 12 tiles, one per 30° phase step.
            For i = 0 To WatermarkEffects.WaveLayerCount - 1
                ' The PNG names are bare, so they resolve inside the work folder that is handed to
                ' FfmpegTools.CreateProcess.
                sb.Append("-loop 1 -framerate 30 -i wave_").Append(i.ToString(CultureInfo.InvariantCulture)).Append(".png ")
            Next
        Else
            sb.Append("-loop 1 -framerate 30 -i tile.png ")
        End If
        ' These two inputs must be added in this order, after the tiles, to match the indexes used
        ' in CreateFilterGraph.
        If options.TrackMotion Then sb.Append("-loop 1 -framerate 30 -i badge.png ")
        If options.HiddenSignal Then sb.Append("-loop 1 -framerate 30 -i signal.png ")
        sb.Append("-filter_complex ").Append(FfmpegTools.QuotePath(filterGraph))
        sb.Append(" -map ").Append(FfmpegTools.QuotePath("[vout]"))
        ' The trailing ? makes the audio map optional, so videos without audio still encode.
        sb.Append(" -map ").Append(FfmpegTools.QuotePath("0:a?"))
        sb.Append(" -c:v libx264 -preset ").Append(options.Preset)
        sb.Append(" -crf ").Append(options.Crf.ToString(CultureInfo.InvariantCulture))
        ' use_metadata_tags lets the MP4 muxer write custom keys such as wm_id, and -map_metadata
        ' 0 carries over the source's tags.
        sb.Append(" -pix_fmt yuv420p -c:a aac -b:a 192k -movflags +faststart+use_metadata_tags ")
        sb.Append("-max_muxing_queue_size 1024 -map_metadata 0 ")
        If options.ForensicId Then
            sb.Append("-metadata wm_id=").Append(id).Append(" ")
            sb.Append("-metadata comment=").Append(FfmpegTools.QuotePath("VideoWatermarkPRO ID=" & id)).Append(" ")
        End If
        sb.Append(FfmpegTools.QuotePath(tempOutput))
        Return sb.ToString()
    End Function

    ' --- FFmpeg 인코딩 실행 ---
    Private Shared Sub Encode(ffmpegFile As String, arguments As String, workDir As String, durationSeconds As Double, hasMotion As Boolean,
                              ct As Threading.CancellationToken, progress As IProgress(Of ExportProgress))
        ' Keeps the last 24 stderr lines that are not progress keys, to include in the failure
        ' message.
        Dim errorTail As New Queue(Of String)()
        Using process = FfmpegTools.CreateProcess(ffmpegFile, arguments, workDir, False)
            ct.ThrowIfCancellationRequested()
            process.Start()
            ' Cancelling kills FFmpeg, which ends stderr and lets the read loop below finish.
            Using registration = ct.Register(Sub() FfmpegTools.KillSafely(process))
                ' Consume stderr continuously so a noisy, verbose encoder cannot block on a
                ' full pipe while the child process waits for it to be drained.
                Dim line = process.StandardError.ReadLine()
                While line IsNot Nothing
                    ' Progress is mapped onto baseline..98. With motion tracking, 30 s into a 60 s
                    ' video gives 15 + 0.5·83 = 56.5%. Elapsed time beyond the duration is capped
                    ' at 98.
                    If line.StartsWith("out_time=", StringComparison.Ordinal) AndAlso durationSeconds > 0 Then
                        Dim elapsed As TimeSpan
                        If TimeSpan.TryParse(line.Substring(9), CultureInfo.InvariantCulture, elapsed) Then
                            Dim baseline = If(hasMotion, 15.0R, 1.0R)
                            Dim percent = baseline + Math.Min(1.0R, elapsed.TotalSeconds / durationSeconds) * (98.0R - baseline)
                            Report(progress, percent, "인코딩 중 " & elapsed.ToString("hh\:mm\:ss") & " / " & TimeSpan.FromSeconds(durationSeconds).ToString("hh\:mm\:ss"))
                        End If
                    ElseIf Not line.StartsWith("frame=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("fps=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("stream_", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("out_time", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("progress=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("bitrate=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("total_size=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("dup_frames=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("drop_frames=", StringComparison.Ordinal) AndAlso
                           Not line.StartsWith("speed=", StringComparison.Ordinal) Then
                        If errorTail.Count >= 24 Then errorTail.Dequeue()
                        errorTail.Enqueue(line)
                    End If
                    line = process.StandardError.ReadLine()
                End While
                ' Reaching end of stream does not guarantee exit, so the code waits before reading
                ' ExitCode.
                process.WaitForExit()
                ' Checked before the exit code so a killed FFmpeg is reported as a cancellation
                ' rather than as an encoding failure.
                ct.ThrowIfCancellationRequested()
                If process.ExitCode <> 0 Then
                    Throw New InvalidOperationException("FFmpeg 인코딩 실패 (종료코드 " & process.ExitCode & ")" & Environment.NewLine & String.Join(Environment.NewLine, errorTail.ToArray()))
                End If
            End Using
        End Using
    End Sub

    ' --- 출력 유틸리티 ---
    Private Shared Function GetOutputPath(input As String, folder As String, id As String) As String
        ' Tries base_WM_id.mp4, then base_WM_id_1.mp4 up to _20, skipping any name whose working
        ' file already exists.
        Dim baseName = IO.Path.GetFileNameWithoutExtension(input)
        For i = 0 To 20
            Dim suffix = If(i = 0, "", "_" & i.ToString(CultureInfo.InvariantCulture))
            Dim candidate = IO.Path.Combine(folder, baseName & "_WM_" & id & suffix & ".mp4")
            If Not IO.File.Exists(candidate) AndAlso Not IO.File.Exists(candidate & ".working.mp4") Then Return candidate
        Next
        ' Thrown only after all 21 candidate names are taken.
        Throw New IO.IOException("출력 파일 이름을 확보할 수 없습니다.")
    End Function

    Private Shared Function HashFile(file As String, ct As Threading.CancellationToken) As String
        ' FileShare.Read lets other readers open the file while it is hashed.
        Using hasher As SHA256 = SHA256.Create(), stream As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' Reads in 1 MiB chunks, checking cancellation before each one, so large files can be
            ' cancelled mid-hash.
            Dim buffer(1024 * 1024 - 1) As Byte
            Do
                ct.ThrowIfCancellationRequested()
                Dim read = stream.Read(buffer, 0, buffer.Length)
                If read = 0 Then Exit Do
                hasher.TransformBlock(buffer, 0, read, buffer, 0)
            Loop
            hasher.TransformFinalBlock(New Byte() {}, 0, 0)
            ' Produces 64 lowercase hex characters with no separators.
            Return BitConverter.ToString(hasher.Hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub Report(sink As IProgress(Of ExportProgress), percent As Double, message As String)
        ' A null sink is allowed, and values outside 0..100 are clamped to that range.
        If sink IsNot Nothing Then sink.Report(New ExportProgress With {.Percent = Math.Max(0R, Math.Min(100R, percent)), .Message = message})
    End Sub

    Private Shared Sub SafeDelete(filePath As String)
        Try
            ' Missing files, locked files and access errors are all ignored.
            If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub
End Class
