' Embeds and detects a faint key-derived pattern in video frames without needing the original. A
' 64-hex-digit key is hashed into one code byte per 8×8 block; CreateSignalBitmap draws each code
' as a small cosine pattern around mid-gray 128, and ScoreGrayFrame correlates a grayscale frame
' with the same patterns. SaveRecord and ReadRecord keep key, export ID and frame size in a
' six-line file, and InspectVideo pulls twelve frames through ffmpeg, scores each and decides
' detection from the pass count.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' 8×8 블록 단위 코사인 기저 변조로 비가시 숨은 신호를 생성하고, 원본 없이 검사 키만으로 점수를 계산해 검출하는 모듈입니다.
''' 가시 ID, 저작권 텍스트와 분리된 내부 키 체계입니다.
''' </summary>
Public NotInheritable Class InvisibleWatermark
    ''' <summary>
    ''' Every basis value lies in [-1, 1], so signal pixels stay within 126 to 130.
    ''' </summary>
    Public Const Amplitude As Integer = 2
    ''' <summary>
    ''' Signs come from the hash, so an unrelated frame gives a sum of random-signed terms over
    ''' their root-sum-square: near 0 with spread about 1.
    ''' </summary>
    Public Const DetectionThreshold As Double = 6.0
    Private Shared ReadOnly Bases As Double(,) = MakeBases()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Eight 8×8 cosine patterns, one per (vertical, horizontal) frequency pair in the table,
    ''' stored row-major. Frequencies are 1 to 3, so each cosine factor sums to zero over 8 samples
    ''' and a flat brightness shift adds nothing to a block's correlation.
    ''' </summary>
    Private Shared Function MakeBases() As Double(,)
        Dim 빈도(7, 1) As Integer
        빈도(0, 0) = 1 : 빈도(0, 1) = 1 : 빈도(1, 0) = 1 : 빈도(1, 1) = 2
        빈도(2, 0) = 2 : 빈도(2, 1) = 1 : 빈도(3, 0) = 2 : 빈도(3, 1) = 2
        빈도(4, 0) = 1 : 빈도(4, 1) = 3 : 빈도(5, 0) = 3 : 빈도(5, 1) = 1
        빈도(6, 0) = 2 : 빈도(6, 1) = 3 : 빈도(7, 0) = 3 : 빈도(7, 1) = 2
        Dim result(7, 63) As Double
        For b = 0 To 7
            For y = 0 To 7
                For x = 0 To 7
                    result(b, y * 8 + x) =
                        Math.Cos(Math.PI * (y + 0.5) * 빈도(b, 0) / 8.0) *
                        Math.Cos(Math.PI * (x + 0.5) * 빈도(b, 1) / 8.0)
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each side must be 8 to 8192, the total at most 33,554,432 pixels (multiplied as Long so
    ''' Integer cannot overflow), and the key exactly 64 lowercase hex digits, the form NewKey
    ''' returns.
    ''' </summary>
    Private Shared Sub Validate(width As Integer, height As Integer, key As String)
        If width < 8 OrElse height < 8 OrElse width > 8192 OrElse height > 8192 OrElse CLng(width) * height > 33554432 Then
            Throw New ArgumentOutOfRangeException(NameOf(width), "숨은 신호는 8×8 이상, 8192픽셀 이하, 총 3,355만 픽셀 이하에서 지원합니다.")
        End If
        If key Is Nothing OrElse Not Regex.IsMatch(key, "\A[0-9a-f]{64}\z", RegexOptions.CultureInvariant) Then
            Throw New ArgumentException("올바른 숨은 신호 검사 키가 아닙니다.", NameOf(key))
        End If
    End Sub

    Public Shared Function NewKey() As String
        Dim bytes(31) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
    End Function

    ''' <summary>
    ''' InspectVideo applies this rule to both the probed video and the recorded size.
    ''' </summary>
    Public Shared Sub ValidateVideo(info As VideoInfo)
        If Double.IsNaN(info.DurationSeconds) OrElse Double.IsInfinity(info.DurationSeconds) OrElse
           info.DurationSeconds < 1 OrElse Math.Min(info.DisplayWidth, info.DisplayHeight) < 144 OrElse
           Math.Max(info.DisplayWidth, info.DisplayHeight) < 256 Then
            Throw New InvalidDataException("숨은 신호는 1초 이상, 가로·세로 중 짧은 변 144px 이상 및 긴 변 256px 이상인 영상에서 지원합니다. 이보다 작으면 숨은 신호를 끄고 내보내세요.")
        End If
    End Sub

    ''' <summary>
    ''' One code byte per complete 8×8 block in row-major order, taken 32 at a time from SHA-256 of
    ''' key:0, key:1 and so on. E.g. 1920×1080 has 240×135 = 32,400 blocks: 1,013 hashes, 16 bytes
    ''' used from the last. Same key and size always give the same codes.
    ''' </summary>
    Private Shared Function Codes(width As Integer, height As Integer, key As String) As Byte()
        Validate(width, height, key)
        Dim count = (width \ 8) * (height \ 8)
        Dim values(count - 1) As Byte
        Using sha = SHA256.Create()
            For offset = 0 To count - 1 Step 32
                Dim part = sha.ComputeHash(Encoding.UTF8.GetBytes(key & ":" & (offset \ 32).ToString(CultureInfo.InvariantCulture)))
                Buffer.BlockCopy(part, 0, values, offset, Math.Min(32, count - offset))
            Next
        End Using
        Return values
    End Function

    ''' <summary>
    ''' Caller owns the returned bitmap. Bit 0 of a block's code sets the sign and bits 1 to 3 pick
    ''' the basis; edge strips narrower than 8 and row padding stay at 128.
    ''' </summary>
    Public Shared Function CreateSignalBitmap(width As Integer, height As Integer, key As String) As Bitmap
        Dim modulation = Codes(width, height, key)
        Dim result As New Bitmap(width, height, PixelFormat.Format24bppRgb)
        Try
            Dim data = result.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Try
                Dim pixels(data.Stride * height - 1) As Byte
                For i = 0 To pixels.Length - 1 : pixels(i) = 128 : Next
                For blockY = 0 To height \ 8 - 1
                    For blockX = 0 To width \ 8 - 1
                        Dim code As Byte = modulation(blockY * (width \ 8) + blockX)
                        Dim sign = If((code And 1) = 1, 1, -1)
                        Dim band = (code >> 1) And 7
                        For y = 0 To 7
                            For x = 0 To 7
                                ' E.g. basis 0.9 with sign −1: 128 + Round(−1.8) = 126, written to
                                ' all three channels as gray.
                                Dim value As Byte = CByte(128 + Math.Round(sign * Amplitude * Bases(band, y * 8 + x)))
                                Dim index = (blockY * 8 + y) * data.Stride + (blockX * 8 + x) * 3
                                pixels(index) = value : pixels(index + 1) = value : pixels(index + 2) = value
                            Next
                        Next
                    Next
                Next
                Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            Finally
                result.UnlockBits(data)
            End Try
            Return result
        Catch
            result.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Needs unpadded 8-bit gray, width × height bytes. Each block's correlation with its basis is
    ''' sign-flipped when code bit 0 is clear; the score is their sum over the root of their sum of
    ''' squares, so the 0.25 factor cancels.
    ''' </summary>
    Public Shared Function ScoreGrayFrame(pixels As Byte(), width As Integer, height As Integer, key As String) As Double
        Dim modulation = Codes(width, height, key)
        If pixels Is Nothing OrElse pixels.Length <> width * height Then Throw New ArgumentException("검사 프레임 크기가 올바르지 않습니다.")
        Dim total = 0.0, variance = 0.0
        For blockY = 0 To height \ 8 - 1
            For blockX = 0 To width \ 8 - 1
                Dim code As Byte = modulation(blockY * (width \ 8) + blockX)
                Dim band = (code >> 1) And 7
                Dim correlation = 0.0
                For y = 0 To 7
                    For x = 0 To 7
                        correlation += pixels((blockY * 8 + y) * width + blockX * 8 + x) * Bases(band, y * 8 + x)
                    Next
                Next
                Dim expected = correlation * If((code And 1) = 1, 0.25, -0.25)
                total += expected : variance += expected * expected
            Next
        Next
        ' A frame where every correlation is zero, such as a flat one, would divide by zero.
        If variance < 0.000001 Then Return 0.0
        Return total / Math.Sqrt(variance)
    End Function

    Public Shared ReadOnly Property KeyDirectory As String
        Get
            Return Path.Combine(HistoryRepository.DataDirectory, "keys")
        End Get
    End Property

    ''' <summary>
    ''' Accepts only the XXXX-XXXX-XXXX letter-digit form and rejects Nothing, so the name always
    ''' matches that pattern.
    ''' </summary>
    Public Shared Function RecordPath(exportId As String) As String
        If Not Regex.IsMatch(If(exportId, ""), "\A[A-Z0-9]{4}-[A-Z0-9]{4}-[A-Z0-9]{4}\z") Then Throw New ArgumentException("식별 ID 형식 오류")
        Return Path.Combine(KeyDirectory, exportId & ".vwmkey")
    End Function

    ''' <summary>
    ''' CreateNew makes the call fail if a record for this ID exists, so a saved key is never
    ''' overwritten.
    ''' </summary>
    Public Shared Sub SaveRecord(exportId As String, width As Integer, height As Integer, key As String, outputHash As String)
        Validate(width, height, key)
        Dim recordFile = RecordPath(exportId)
        Directory.CreateDirectory(KeyDirectory)
        Using stream As New FileStream(recordFile, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            Using writer As New StreamWriter(stream, New UTF8Encoding(False))
                writer.WriteLine("VWM-HIDDEN-1")
                writer.WriteLine(exportId)
                writer.WriteLine(width.ToString(CultureInfo.InvariantCulture))
                writer.WriteLine(height.ToString(CultureInfo.InvariantCulture))
                writer.WriteLine(key)
                writer.WriteLine(outputHash)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Requires at most 4,096 bytes, exactly six lines, the VWM-HIDDEN-1 tag, integer sizes and a
    ''' 64-digit hex hash; RecordPath is called only for its ID check. The hash is not returned.
    ''' </summary>
    Public Shared Function ReadRecord(filePath As String) As HiddenSignalRecord
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            If stream.Length > 4096 Then Throw New InvalidDataException("검사 키 파일이 너무 큽니다.")
            Using reader As New StreamReader(stream, Encoding.UTF8, True)
                Dim header = reader.ReadLine(), id = reader.ReadLine(), width As Integer, height As Integer
                If Not Integer.TryParse(reader.ReadLine(), width) OrElse
                   Not Integer.TryParse(reader.ReadLine(), height) Then Throw New InvalidDataException("검사 키 해상도 오류")
                Dim key = reader.ReadLine(), hash = reader.ReadLine()
                If header <> "VWM-HIDDEN-1" OrElse reader.ReadLine() IsNot Nothing OrElse
                   Not Regex.IsMatch(If(hash, ""), "\A[0-9a-fA-F]{64}\z") Then
                    Throw New InvalidDataException("지원하지 않거나 손상된 검사 키 파일입니다.")
                End If
                Validate(width, height, key)
                RecordPath(id)
                Return New HiddenSignalRecord With {.ExportId = id, .Width = width, .Height = height, .Key = key}
            End Using
        End Using
    End Function

    Public Shared Function InspectVideo(ffmpeg As String, ffprobe As String, video As String,
                                        record As HiddenSignalRecord, cancellation As CancellationToken) As HiddenSignalResult
        Validate(record.Width, record.Height, record.Key)
        ' Probing and extraction share a two-minute cap that also ends on the caller's
        ' cancellation.
        Using timeout = CancellationTokenSource.CreateLinkedTokenSource(cancellation)
            timeout.CancelAfter(TimeSpan.FromMinutes(2))
            Dim token = timeout.Token
            Dim info = FfmpegTools.Probe(ffprobe, video, token)
            ValidateVideo(info)
            ValidateVideo(New VideoInfo With {.Width = record.Width, .Height = record.Height,
                                              .DurationSeconds = info.DurationSeconds})
            ' Aspect ratios must agree within 1%: 1280×720 against a 1920×1080 record passes,
            ' 1440×1080 gives 1.333/1.778 − 1 = −0.25 and is refused.
            If Math.Abs((info.DisplayWidth / CDbl(info.DisplayHeight)) /
                        (record.Width / CDbl(record.Height)) - 1.0) > 0.01 Then
                Throw New InvalidDataException("원본과 화면 비율이 다릅니다. 잘라내기·회전된 영상의 신호 검사는 지원하지 않습니다.")
            End If
            Dim scores As New List(Of Double)
            For index = 0 To 11
                token.ThrowIfCancellationRequested()
                ' Middle of twelve equal segments; a 60-second video gives 2.5 s, 7.5 s … 57.5 s.
                Dim stamp = info.DurationSeconds * (index + .5R) / 12.0
                Dim arguments = "-v error -nostdin -ss " & stamp.ToString("F4", CultureInfo.InvariantCulture) &
                                " -i " & FfmpegTools.QuotePath(video) & " -frames:v 1 -vf " &
                                FfmpegTools.QuotePath("scale=" & record.Width.ToString(CultureInfo.InvariantCulture) & ":" &
                                record.Height.ToString(CultureInfo.InvariantCulture) & ":flags=bicubic,format=gray") & " -f rawvideo pipe:1"
                Using process = FfmpegTools.CreateProcess(ffmpeg, arguments, Path.GetDirectoryName(ffmpeg), True)
                    process.Start()
                    Using registration = token.Register(Sub() FfmpegTools.KillSafely(process))
                        ' Stderr is drained concurrently so a full error pipe cannot stall ffmpeg
                        ' while stdout is read.
                        Dim errorTask = process.StandardError.ReadToEndAsync()
                        Dim frame(record.Width * record.Height - 1) As Byte, read As Integer = 0
                        While read < frame.Length
                            Dim n = process.StandardOutput.BaseStream.Read(frame, read, frame.Length - read)
                            If n = 0 Then Exit While
                            read += n
                        End While
                        process.WaitForExit() : token.ThrowIfCancellationRequested()
                        If process.ExitCode <> 0 Then Throw New IOException("검사 프레임을 읽지 못했습니다: " & errorTask.GetAwaiter().GetResult())
                        ' A frame cut short is skipped, not scored, so Frames may be under twelve.
                        If read = frame.Length Then scores.Add(ScoreGrayFrame(frame, record.Width, record.Height, record.Key))
                    End Using
                End Using
            Next
            scores.Sort()
            Dim passing = scores.FindAll(Function(value) value >= DetectionThreshold).Count
            ' After sorting, index Count \ 2 is the median, the upper middle value for an even
            ' count.
            Dim median = If(scores.Count = 0, 0.0, scores(scores.Count \ 2))
            ' Needs at least eight scored frames with 75% passing: 12 need 9, 10 need 8 (Ceiling
            ' 7.5), 8 need 6.
            Return New HiddenSignalResult With {
                .ExportId = record.ExportId, .Frames = scores.Count, .PassingFrames = passing,
                .MedianScore = median, .Detected = scores.Count >= 8 AndAlso passing >= Math.Ceiling(scores.Count * .75)}
        End Using
    End Function
End Class

Public NotInheritable Class HiddenSignalRecord
    Public Property ExportId As String
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Key As String
End Class

Public NotInheritable Class HiddenSignalResult
    Public Property ExportId As String
    Public Property Frames As Integer
    Public Property PassingFrames As Integer
    Public Property MedianScore As Double
    Public Property Detected As Boolean
End Class
