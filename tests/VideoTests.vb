Imports System.IO
Imports System.Threading

Public Class VideoTests
    ''' <summary>
    ''' Cancels the export from inside progress reporting once a message starts with the encoding
    ''' prefix, so cancellation lands mid-encode. Later matching reports call Cancel again, which
    ''' has no further effect.
    ''' </summary>
    Private Class CancelWhenEncoding
        Implements IProgress(Of ExportProgress)

        Public ReadOnly Source As New CancellationTokenSource()

        Public Sub Report(value As ExportProgress) Implements IProgress(Of ExportProgress).Report
            If value.Message.StartsWith("인코딩 중", StringComparison.Ordinal) Then Source.Cancel()
        End Sub
    End Class

    <Fact>
    Public Sub ExportWritesTheMarkedVideoAndItsRecords()
        ' The first read runs the shared export; later tests reuse its result.
        Dim result = Exported.Value
        Assert.True(File.Exists(result.OutputPath))
        ' ffprobe prints only the wm_id container tag, with noprint_wrappers dropping the section
        ' brackets, so the trimmed output must equal TAG:wm_id= followed by the ID.
        Dim tags = FfmpegTools.RunCapture(Ffprobe, "-v error -show_entries format_tags=wm_id -of default=noprint_wrappers=1 " & FfmpegTools.QuotePath(result.OutputPath), CancellationToken.None)
        Assert.Equal("TAG:wm_id=" & result.ExportId, tags.Trim())
        ' A sidecar named after the output plus .watermark.txt names the export ID.
        Assert.Contains("Watermark ID: " & result.ExportId, File.ReadAllText(result.OutputPath & ".watermark.txt"))
        ' History stores the same SHA-256 the result reports, and a key record exists for the ID.
        Assert.Equal(result.HashSha256, HistoryRepository.Search(result.ExportId).Single().Sha256)
        Assert.True(File.Exists(InvisibleWatermark.RecordPath(result.ExportId)))

        ' A second export with the wave effect, no motion tracking and no hidden signal must still
        ' produce a file.
        Dim options = NewOptions()
        options.Effect = WatermarkEffect.Wave
        options.TrackMotion = False
        options.HiddenSignal = False
        Assert.True(File.Exists(ExportService.ProcessVideo(ClipWithAudio.Value, options, CancellationToken.None, Nothing).OutputPath))
    End Sub

    <Fact>
    Public Sub CancelledExportLeavesNoWorkingFile()
        Dim options = NewOptions()
        ' A folder of its own keeps files from other exports out of the emptiness check.
        options.OutputDirectory = Path.Combine(Root, "cancelled")
        Dim progress As New CancelWhenEncoding()
        ' ThrowsAny also accepts subclasses such as TaskCanceledException.
        Assert.ThrowsAny(Of OperationCanceledException)(Function() ExportService.ProcessVideo(ClipWithAudio.Value, options, progress.Source.Token, progress))
        ' GetFiles would throw on a missing folder, so the folder must exist yet hold no partial
        ' output.
        Assert.Empty(Directory.GetFiles(options.OutputDirectory))
    End Sub

    <Fact>
    Public Sub HiddenSignalIsFoundOnlyInTheExportedCopy()
        Dim keyFile = InvisibleWatermark.RecordPath(Exported.Value.ExportId)
        ' The record from the export detects its signal in the exported copy but not in the
        ' unmarked source clip.
        Dim record = InvisibleWatermark.ReadRecord(keyFile)
        Assert.True(InvisibleWatermark.InspectVideo(Ffmpeg, Ffprobe, Exported.Value.OutputPath, record, CancellationToken.None).Detected)
        Assert.False(InvisibleWatermark.InspectVideo(Ffmpeg, Ffprobe, ClipWithAudio.Value, record, CancellationToken.None).Detected)

        Dim lines = File.ReadAllLines(keyFile)
        Dim altered = Path.Combine(Root, "altered.vwmkey")
        ' Replacing the first line, or appending an extra line, must make ReadRecord throw
        ' InvalidDataException, so both the header and the line count are checked.
        File.WriteAllLines(altered, {"VWM-HIDDEN-2"}.Concat(lines.Skip(1)))
        Assert.Throws(Of InvalidDataException)(Function() InvisibleWatermark.ReadRecord(altered))
        File.WriteAllLines(altered, lines.Concat({"extra"}))
        Assert.Throws(Of InvalidDataException)(Function() InvisibleWatermark.ReadRecord(altered))
    End Sub

    <Fact>
    Public Sub MotionTrackerFollowsTheMovingBox()
        ' Only points where the box was found are kept; at least four must remain.
        Dim detected = MotionTracker.Analyze(Ffmpeg, MovingBoxClip.Value, 2, 4, CancellationToken.None, Nothing).Where(Function(point) point.Detected).ToList()
        Assert.True(detected.Count >= 4)
        ' The box moves right at 60 pixels per second from x=20, so X ratios must strictly rise
        ' and span over 0.3. Its top sits at y=100 and it is 40 tall, so its centre is at 120 of
        ' 240 = 0.5.
        For index = 1 To detected.Count - 1
            Assert.True(detected(index).XRatio > detected(index - 1).XRatio)
        Next
        Assert.True(detected.Last().XRatio - detected.First().XRatio > 0.3)
        Assert.InRange(detected.Last().YRatio, 0.4, 0.6)
        ' Zero and five samples are both outside the accepted range.
        For Each samples In {0, 5}
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() MotionTracker.Analyze(Ffmpeg, MovingBoxClip.Value, samples, 4, CancellationToken.None, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub PreviewDrawsTheWatermarkOnASnapshot()
        ' The source clip is 320 wide, so a 960-wide snapshot shows that Snapshot enlarges the
        ' frame.
        Dim png = FfmpegTools.Snapshot(Ffmpeg, ClipWithAudio.Value, Path.Combine(Root, "preview.png"), CancellationToken.None)
        Using frame As New Bitmap(png), marked As New Bitmap(frame)
            Assert.Equal(960, frame.Width)
            Using g = Graphics.FromImage(marked)
                ' Only opacity is set, so the preview uses the default text and every other
                ' default option.
                WatermarkRenderer.DrawPreview(g, marked.Width, marked.Height, New WatermarkOptions With {.OpacityPercent = 80})
            End Using
            Dim changed = 0
            ' Comparing every fourth pixel in each direction keeps the check quick while still
            ' requiring over 500 changed samples.
            For y = 0 To frame.Height - 1 Step 4
                For x = 0 To frame.Width - 1 Step 4
                    If frame.GetPixel(x, y) <> marked.GetPixel(x, y) Then changed += 1
                Next
            Next
            Assert.True(changed > 500)
        End Using
    End Sub

    <Fact>
    Public Sub FfmpegIsFoundOnPathButAMissingChoiceIsNotReplaced()
        ' A chosen path that does not exist yields an empty string rather than a fallback to PATH.
        Assert.Equal("", FfmpegTools.FindExecutable("ffmpeg.exe", Path.Combine(Root, "missing", "ffmpeg.exe")))
        ' Without a chosen path, the stub placed first on PATH is returned.
        Assert.Equal(Ffmpeg, FfmpegTools.FindExecutable("ffmpeg.exe"))
    End Sub
End Class
