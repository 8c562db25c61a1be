' Finds where the strongest motion is in a video. FFmpeg turns the video into small grayscale
' frames on a pipe, and each frame is compared with the one before it. Analyze reads fixed-size
' frames through ReadFrame and hands each consecutive pair to FindMotion. FindMotion marks changed
' 8×8 blocks, groups touching blocks with a breadth-first search through Enqueue, and picks the
' group that best fits the current track. Analyze smooths that point and records one TrackPoint
' per sampled frame.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Threading

Public NotInheritable Class MotionTracker
    ''' <summary>
    ''' A 160×96 frame is exactly 15,360 bytes of 8-bit gray, split into a 20×12 grid of 240 blocks.
    ''' </summary>
    Private Const FrameW As Integer = 160
    Private Const FrameH As Integer = 96
    Private Const BlockSize As Integer = 8
    Private Const GridW As Integer = FrameW \ BlockSize
    Private Const GridH As Integer = FrameH \ BlockSize

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns one point per sampled frame in 0–1 ratio coordinates, repeating the last smoothed
    ''' position with Detected False when a frame has no accepted motion. durationSeconds only
    ''' scales progress, and an empty output or a non-zero exit code throws.
    ''' </summary>
    Public Shared Function Analyze(ffmpegPath As String, inputFile As String, samplesPerSecond As Integer,
                                   durationSeconds As Double, ct As CancellationToken,
                                   onProgress As Action(Of Double)) As List(Of TrackPoint)
        If samplesPerSecond < 1 OrElse samplesPerSecond > 4 Then
            Throw New ArgumentOutOfRangeException(NameOf(samplesPerSecond))
        End If

        Dim result As New List(Of TrackPoint)()
        Dim args = "-hide_banner -nostdin -loglevel error -i " & FfmpegTools.QuotePath(inputFile) & " -an -sn -dn -vf " &
                   FfmpegTools.QuotePath($"fps={samplesPerSecond.ToString(CultureInfo.InvariantCulture)},scale={FrameW}:{FrameH}:flags=fast_bilinear,format=gray") &
                   " -pix_fmt gray -f rawvideo pipe:1"
        Dim current(FrameW * FrameH - 1) As Byte
        Dim previous(FrameW * FrameH - 1) As Byte
        Dim hasPrevious = False
        ' The track starts at the frame centre. hasTarget stays False until the first detection,
        ' and it changes both FindMotion's distance penalty and the blending strength.
        Dim trackedX = 0.5R
        Dim trackedY = 0.5R
        Dim hasTarget = False

        Using process = FfmpegTools.CreateProcess(ffmpegPath, args, Path.GetDirectoryName(ffmpegPath), True)
            ct.ThrowIfCancellationRequested()
            process.Start()
            Using registration = ct.Register(Sub() FfmpegTools.KillSafely(process))
                ' Standard error is read asynchronously from the start so FFmpeg cannot stall on a
                ' full error pipe while this loop waits on standard output.
                Dim errorTask = process.StandardError.ReadToEndAsync()
                Dim frameIndex = 0
                Do
                    ct.ThrowIfCancellationRequested()
                    Dim read = ReadFrame(process.StandardOutput.BaseStream, current, ct)
                    ' Zero bytes means the stream ended cleanly between frames, and any other
                    ' short count is a truncated frame.
                    If read = 0 Then
                        Exit Do
                    ElseIf read <> current.Length Then
                        Throw New InvalidDataException("분석 프레임 크기가 손상되었습니다.")
                    End If

                    Dim rawDetection = False
                    Dim rawX = trackedX, rawY = trackedY
                    If hasPrevious Then
                        rawDetection = FindMotion(previous, current, trackedX, trackedY, hasTarget, rawX, rawY)
                    End If
                    If rawDetection Then
                        ' Exponential smoothing: the first detection jumps straight to the raw
                        ' point and later ones move 38% of the way. For example, tracked 0.5 and
                        ' raw 0.8 give 0.5·0.62 + 0.8·0.38 = 0.614.
                        Dim alpha = If(hasTarget, 0.38R, 1R)
                        trackedX = trackedX * (1 - alpha) + rawX * alpha
                        trackedY = trackedY * (1 - alpha) + rawY * alpha
                        hasTarget = True
                    End If

                    ' Time comes from the frame index, so at 4 samples per second index 6 is at
                    ' 1.5 s.
                    result.Add(New TrackPoint With {
                        .TimeSeconds = frameIndex / CDbl(samplesPerSecond),
                        .XRatio = trackedX,
                        .YRatio = trackedY,
                        .Detected = rawDetection
                    })
                    ' The copy is needed because the next ReadFrame overwrites current in place.
                    Buffer.BlockCopy(current, 0, previous, 0, current.Length)
                    hasPrevious = True
                    frameIndex += 1
                    ' Progress is reported every fifth frame as elapsed sample time over duration,
                    ' capped at 1. With 2 samples per second and a 10 s video, frame 10 reports
                    ' 0.5.
                    If frameIndex Mod 5 = 0 AndAlso onProgress IsNot Nothing AndAlso durationSeconds > 0 Then
                        onProgress(Math.Min(1R, frameIndex / CDbl(samplesPerSecond) / durationSeconds))
                    End If
                Loop
                process.WaitForExit()
                ' Checked before the exit code so a run ended by cancellation surfaces as
                ' OperationCanceledException rather than as an FFmpeg error.
                ct.ThrowIfCancellationRequested()
                If process.ExitCode <> 0 Then
                    Throw New InvalidOperationException("움직임 분석 중 FFmpeg 오류: " & errorTask.GetAwaiter().GetResult())
                End If
            End Using
        End Using

        If result.Count = 0 Then
            Throw New InvalidOperationException("동영상 프레임을 읽지 못했습니다.")
        End If
        onProgress?.Invoke(1R)
        Return result
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so this loops until the buffer is full or the
    ''' stream ends, and returns how many bytes were filled.
    ''' </summary>
    Private Shared Function ReadFrame(stream As Stream, destination() As Byte, ct As CancellationToken) As Integer
        Dim total = 0
        Do While total < destination.Length
            ct.ThrowIfCancellationRequested()
            Dim count = stream.Read(destination, total, destination.Length - total)
            If count = 0 Then Exit Do
            total += count
        Loop
        Return total
    End Function

    ''' <summary>
    ''' A block is active when at least 11 of its 64 pixels differ by 25 or more gray levels. When
    ''' nothing qualifies it returns False and leaves xRatio and yRatio as the caller set them.
    ''' </summary>
    Private Shared Function FindMotion(previous() As Byte, current() As Byte, oldX As Double,
                                       oldY As Double, hasTarget As Boolean,
                                       ByRef xRatio As Double, ByRef yRatio As Double) As Boolean
        Dim active(239) As Boolean
        Dim activeCount = 0
        For gy = 0 To GridH - 1
            For gx = 0 To GridW - 1
                Dim changed = 0
                For y = 0 To BlockSize - 1
                    For x = 0 To BlockSize - 1
                        Dim index = (gy * BlockSize + y) * FrameW + gx * BlockSize + x
                        If Math.Abs(CInt(current(index)) - CInt(previous(index))) >= 25 Then changed += 1
                    Next
                Next
                If changed >= 11 Then
                    active(gy * GridW + gx) = True
                    activeCount += 1
                End If
            Next
        Next
        ' Fewer than 2 or more than 91 active blocks out of 240 counts as no detection.
        If activeCount < 2 OrElse activeCount > 91 Then Return False

        Dim visited(239) As Boolean
        Dim queue(239) As Integer
        Dim best = Double.NegativeInfinity
        Dim bestX = oldX, bestY = oldY
        ' Each unvisited active block starts a new 4-connected component, whose centroid is the
        ' mean of its block centres in ratio coordinates.
        For start = 0 To active.Length - 1
            If Not active(start) OrElse visited(start) Then Continue For
            Dim head = 0, tail = 1
            queue(0) = start
            visited(start) = True
            Dim sumX = 0R, sumY = 0R, count = 0
            Do While head < tail
                Dim index = queue(head)
                head += 1
                Dim gx = index Mod GridW, gy = index \ GridW
                count += 1
                sumX += (gx + 0.5R) / GridW
                sumY += (gy + 0.5R) / GridH
                If gx > 0 Then Enqueue(index - 1, active, visited, queue, tail)
                If gx < GridW - 1 Then Enqueue(index + 1, active, visited, queue, tail)
                If gy > 0 Then Enqueue(index - GridW, active, visited, queue, tail)
                If gy < GridH - 1 Then Enqueue(index + GridW, active, visited, queue, tail)
            Loop

            ' Single-block components are skipped, though their block stays visited.
            If count < 2 Then Continue For
            Dim x = sumX / count, y = sumY / count
            Dim distance = Math.Sqrt((x - oldX) * (x - oldX) + (y - oldY) * (y - oldY))
            ' Bigger components score higher, minus a distance penalty that is stronger once a
            ' target exists. With a target, 6 blocks 0.3 away score 1.8 and lose to 3 blocks 0.05
            ' away scoring 2.3.
            Dim score = count - If(hasTarget, 14R * distance, 3R * distance)
            If score > best Then
                best = score
                bestX = x : bestY = y
            End If
        Next
        If Double.IsNegativeInfinity(best) Then Return False
        xRatio = Math.Max(0R, Math.Min(1R, bestX))
        yRatio = Math.Max(0R, Math.Min(1R, bestY))
        Return True
    End Function

    ''' <summary>
    ''' Marking a block visited on enqueue keeps it in the queue at most once, so the 240-slot queue
    ''' cannot overflow.
    ''' </summary>
    Private Shared Sub Enqueue(index As Integer, active() As Boolean, visited() As Boolean, queue() As Integer, ByRef tail As Integer)
        If Not active(index) OrElse visited(index) Then Return
        visited(index) = True
        queue(tail) = index
        tail += 1
    End Sub
End Class
