' Finds the ffmpeg and ffprobe executables, runs them as hidden child processes, and turns what
' they print into results. FindExecutable and FindFfprobe supply the paths that callers pass to
' Probe and Snapshot. Both of those run through RunCapture, which builds the process with
' CreateProcess and hooks cancellation to KillSafely. Probe parses ffprobe's key=value lines into
' a VideoInfo, and Snapshot writes a single PNG frame. Probe and Snapshot wrap every file path
' with QuotePath before putting it into an argument string.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>FFmpeg/ffprobe 실행과 관련된 공용 도우미 함수입니다.</summary>
Public NotInheritable Class FfmpegTools

    ''' <summary>
    ''' The private constructor stops instances from being created, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>경로를 cmd 인자에 안전하게 넣기 위해 큰따옴표로 감쌉니다.</summary>
    Public Shared Function QuotePath(value As String) As String
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        ' An embedded quote would close the quoting early and split the path into extra arguments,
        ' so it is rejected. For example, C:\a b\c.mp4 becomes "C:\a b\c.mp4".
        If value.Contains("""") Then Throw New ArgumentException("경로에 큰따옴표가 포함되어 있습니다.")
        Return """" & value & """"
    End Function

    ''' <summary>
    ''' 실행 파일을 찾는 우선순위입니다.
    ''' 1) 사용자가 직접 선택한 ffmpeg.exe
    ''' 2) 자동 설치 위치, 앱/상위 폴더의 tools 폴더
    ''' 3) 운영체제 PATH 환경변수
    ''' </summary>
    Public Shared Function FindExecutable(exeName As String, Optional requested As String = "") As String
        If Not String.IsNullOrWhiteSpace(requested) Then
            ' An explicit request is final: surrounding spaces and quotes are stripped, and a
            ' missing file returns an empty string without falling back to any other location.
            Dim candidate As String = System.IO.Path.GetFullPath(requested.Trim().Trim(""""c))
            Return If(System.IO.File.Exists(candidate), candidate, "")
        End If

        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The first file that exists wins. The order is the installer directory, then tools beside
        ' the app, then the app folder itself, then tools two and three levels above the base
        ' directory.
        Dim localCandidates As New List(Of String) From {
            System.IO.Path.Combine(FfmpegInstaller.InstallDirectory, exeName),
            System.IO.Path.Combine(baseDir, "tools", exeName),
            System.IO.Path.Combine(baseDir, exeName),
            System.IO.Path.Combine(System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, "..", "..")), "tools", exeName),
            System.IO.Path.Combine(System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, "..", "..", "..")), "tools", exeName)
        }
        For Each item As String In localCandidates
            If System.IO.File.Exists(item) Then Return System.IO.Path.GetFullPath(item)
        Next

        Dim pathVariable As String = Environment.GetEnvironmentVariable("PATH")
        If Not String.IsNullOrEmpty(pathVariable) Then
            ' PATH entries are tried in their listed order, with surrounding quotes removed.
            For Each entry As String In pathVariable.Split(System.IO.Path.PathSeparator)
                Dim folder As String = entry.Trim().Trim(""""c)
                If folder.Length = 0 Then Continue For
                Try
                    Dim candidate As String = System.IO.Path.Combine(folder, exeName)
                    If System.IO.File.Exists(candidate) Then Return System.IO.Path.GetFullPath(candidate)
                Catch exArg As ArgumentException
                    ' PATH 항목에 잘못된 문자가 있으면 해당 항목은 건너뜀
                End Try
            Next
        End If

        ' An empty string, not Nothing, means the file was not found, so callers must test for
        ' emptiness.
        Return ""
    End Function

    ''' <summary>ffmpeg.exe와 같은 폴더에 있는 ffprobe.exe를 우선 찾습니다.</summary>
    Public Shared Function FindFfprobe(ffmpegFile As String) As String
        ' The copy beside ffmpeg is checked first so that a matching pair is used; otherwise the
        ' general search runs with no requested path.
        Dim sibling As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ffmpegFile), "ffprobe.exe")
        If System.IO.File.Exists(sibling) Then Return sibling
        Return FindExecutable("ffprobe.exe")
    End Function

    ''' <summary>콘솔 창 없이 실행되는 FFmpeg 프로세스를 만듭니다.</summary>
    Public Shared Function CreateProcess(exeFile As String, arguments As String, workingDirectory As String,
                                         redirectStdout As Boolean) As Process
        ' UseShellExecute must be False for stream redirection to work. Stderr is always
        ' redirected so that RunCapture can report it when the process fails.
        Return New Process With {
            .StartInfo = New ProcessStartInfo With {
                .FileName = exeFile,
                .Arguments = arguments,
                .WorkingDirectory = workingDirectory,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = redirectStdout,
                .RedirectStandardError = True
            }
        }
    End Function

    Public Shared Sub KillSafely(p As Process)
        Try
            ' The process can exit between the HasExited check and Kill, so the exceptions are
            ' ignored and the cancellation callback never throws.
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Catch ex As InvalidOperationException
            ' 이미 종료됨
        Catch ex As System.ComponentModel.Win32Exception
            ' 종료 권한 부족 등
        End Try
    End Sub

    ''' <summary>외부 실행 파일을 실행하고 표준 출력을 모두 반환합니다.</summary>
    Public Shared Function RunCapture(exe As String, arguments As String, cancellation As CancellationToken,
                                      Optional workDir As String = Nothing) As String
        ' When no working directory is given, the executable's own folder is used.
        If String.IsNullOrEmpty(workDir) Then workDir = System.IO.Path.GetDirectoryName(exe)
        Using p As Process = CreateProcess(exe, arguments, workDir, True)
            ' Checking before Start means an already-cancelled token never launches a process.
            cancellation.ThrowIfCancellationRequested()
            p.Start()
            ' Killing the process on cancellation ends the blocking reads and WaitForExit.
            ' Disposing the registration afterward stops the callback from touching a disposed
            ' process.
            Using cancellation.Register(Sub() KillSafely(p))
                ' Stderr is drained asynchronously while stdout is read synchronously. Reading the
                ' two streams one after the other could deadlock once the child fills the pipe
                ' that is not being read.
                Dim errTask As Task(Of String) = p.StandardError.ReadToEndAsync()
                Dim output As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                ' After a kill caused by cancellation, this throws OperationCanceledException
                ' instead of reporting the nonzero exit code as an FFmpeg error.
                cancellation.ThrowIfCancellationRequested()
                ' Stderr text is used only for the failure message and is discarded when the run
                ' succeeds.
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("FFmpeg 실행 오류: " & errTask.GetAwaiter().GetResult())
                Return output
            End Using
        End Using
    End Function

    ''' <summary>ffprobe로 영상 해상도, 회전 정보, 길이를 읽습니다.</summary>
    Public Shared Function Probe(probePath As String, videoPath As String, cancellation As CancellationToken) As VideoInfo
        ' With the default writer and noprint_wrappers=1, each entry prints as one key=value line,
        ' such as width=1920 or duration=12.480000.
        Dim args As String = "-v error -select_streams v:0 " &
                             "-show_entries stream=width,height:stream_tags=rotate:stream_side_data=rotation:format=duration " &
                             "-of default=noprint_wrappers=1 " & QuotePath(videoPath)
        Dim output As String = RunCapture(probePath, args, cancellation)
        Dim info As New VideoInfo
        ' Splitting on both CR and LF, with empty entries removed, handles either line ending.
        For Each line As String In output.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim idx As Integer = line.IndexOf("="c)
            ' Lines with no '=' or with an empty key are skipped.
            If idx <= 0 Then Continue For
            Dim key As String = line.Substring(0, idx).Trim().ToLowerInvariant()
            Dim raw As String = line.Substring(idx + 1).Trim()
            Select Case key
                Case "width"
                    Dim valueNumber As Integer
                    ' Values that do not parse leave the field at its default.
                    If Integer.TryParse(raw, valueNumber) Then info.Width = valueNumber
                Case "height"
                    Dim valueNumber As Integer
                    If Integer.TryParse(raw, valueNumber) Then info.Height = valueNumber
                Case "rotate", "rotation"
                    Dim valueNumber As Integer
                    If Integer.TryParse(raw, valueNumber) Then info.Rotation = valueNumber
                Case "duration"
                    Dim valueDouble As Double
                    ' Invariant culture is used so that "12.480000" parses as 12.48 on
                    ' comma-decimal locales. Values that are unparsable, NaN, or not positive
                    ' leave DurationSeconds unset.
                    If Double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, valueDouble) AndAlso Not Double.IsNaN(valueDouble) AndAlso valueDouble > 0 Then
                        info.DurationSeconds = valueDouble
                    End If
            End Select
        Next
        ' Only width and height are required; rotation and duration may remain unset.
        If info.Width <= 0 OrElse info.Height <= 0 Then Throw New InvalidOperationException("동영상 해상도를 확인할 수 없습니다: " & System.IO.Path.GetFileName(videoPath))
        Return info
    End Function

    ''' <summary>0.5초 지점 한 장만 생성해 옵션 화면 미리보기에 사용합니다.</summary>
    Public Shared Function Snapshot(ffmpegPath As String, inputFile As String, outputPng As String,
                                    cancellation As CancellationToken) As String
        ' Placing -ss before -i seeks in the input, and -y overwrites an existing PNG.
        ' scale=960:-2 keeps the aspect ratio with an even height, so 1920x1080 becomes 960x540.
        Dim args As String = $"-hide_banner -loglevel error -nostdin -y -ss 0.5 -i {QuotePath(inputFile)} -frames:v 1 -vf {QuotePath("scale=960:-2")} {QuotePath(outputPng)}"
        RunCapture(ffmpegPath, args, cancellation)
        ' A zero exit code is not taken as proof that a frame was written, so the output file must
        ' also exist.
        If Not System.IO.File.Exists(outputPng) Then Throw New System.IO.IOException("미리보기 이미지 생성에 실패했습니다.")
        Return outputPng
    End Function

End Class
