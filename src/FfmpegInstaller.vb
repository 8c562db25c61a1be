' Downloads, verifies and installs the ffmpeg and ffprobe Windows executables into a per-user
' folder, and also detects an existing install. EnsureInstalledAsync drives the whole flow. It
' first returns any install that InstalledExecutable accepts. Otherwise it reads the published
' SHA-256, streams the zip into a fresh working folder, hashes it, extracts the two executables,
' runs each with -version through CheckExecutable, and then moves them into InstallDirectory.
' Progress is reported through Notify as a rising percentage, and a Finally block tries to delete
' the working folder on every exit path.
Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' All members are Shared and the constructor is Private, so the class is never instantiated and
''' holds no mutable state between calls.
''' </summary>
Friend NotInheritable Class FfmpegInstaller
    Private Const ArchiveUrl As String = "https://www.gyan.dev/ffmpeg/builds/ffmpeg-release-essentials.zip"
    Private Const ChecksumUrl As String = "https://www.gyan.dev/ffmpeg/builds/ffmpeg-release-essentials.zip.sha256"
    ''' <summary>
    ''' 400 MiB, or 419,430,400 bytes. This caps both the advertised Content-Length and the bytes
    ''' actually streamed to disk.
    ''' </summary>
    Private Const MaximumArchiveBytes As Long = 400L * 1024L * 1024L
    ''' <summary>
    ''' 800 MiB. This caps the uncompressed size of each extracted executable.
    ''' </summary>
    Private Const MaximumExecutableBytes As Long = 800L * 1024L * 1024L

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property InstallDirectory As String
        Get
            ' A fixed folder chain under the per-user local application data folder.
            ' EnsureInstalledAsync builds its working folder under this folder's parent, so the
            ' final Directory.Move stays on one volume.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VideoWatermarkPRO", "runtime", "ffmpeg")
        End Get
    End Property

    ''' <summary>
    ''' Returns the ffmpeg.exe path only when both executables exist and are each larger than 100000
    ''' bytes. Otherwise it returns an empty string, and callers test the result with Length &gt; 0.
    ''' </summary>
    Public Shared Function InstalledExecutable() As String
        Dim executable As String = Path.Combine(InstallDirectory, "ffmpeg.exe")
        Dim probe As String = Path.Combine(InstallDirectory, "ffprobe.exe")
        If File.Exists(executable) AndAlso File.Exists(probe) Then
            Dim executableInfo As New FileInfo(executable)
            Dim probeInfo As New FileInfo(probe)
            If executableInfo.Length > 100000 AndAlso probeInfo.Length > 100000 Then Return executable
        End If
        Return String.Empty
    End Function

    Private Shared Sub RequireHttps(response As HttpResponseMessage)
        ' Checks the scheme of the request attached to the response, which after redirects
        ' followed by HttpClientHandler is the last hop. A response served over plain HTTP is
        ' therefore rejected even when the start URL was HTTPS.
        If response.RequestMessage Is Nothing OrElse response.RequestMessage.RequestUri Is Nothing OrElse response.RequestMessage.RequestUri.Scheme <> Uri.UriSchemeHttps Then
            Throw New InvalidOperationException("보안 연결(HTTPS)이 아니어서 다운로드를 중단했습니다.")
        End If
    End Sub

    Private Shared Sub CheckExecutable(executablePath As String, cancellation As Threading.CancellationToken)
        Using process As New Process()
            process.StartInfo = New ProcessStartInfo With {
                .FileName = executablePath,
                .Arguments = "-version",
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = False,
                .RedirectStandardError = False
            }
            ' Checking cancellation before Start means no process is launched once cancellation
            ' has been requested.
            cancellation.ThrowIfCancellationRequested()
            process.Start()
            ' The process gets 15 seconds. If it times out, OrElse skips reading ExitCode, and the
            ' process is passed to FfmpegTools.KillSafely before the exception is thrown.
            If Not process.WaitForExit(15000) OrElse process.ExitCode <> 0 Then
                FfmpegTools.KillSafely(process)
                Throw New InvalidDataException("다운로드한 실행 파일을 시작할 수 없습니다: " & Path.GetFileName(executablePath))
            End If
            cancellation.ThrowIfCancellationRequested()
        End Using
    End Sub

    Private Shared Sub Notify(progress As IProgress(Of FfmpegInstallProgress), stage As String, percent As Integer, detail As String)
        If progress Is Nothing Then Return
        ' Percent is clamped to 0 to 100, so -5 reports 0 and 120 reports 100. A Nothing progress
        ' sink silently receives nothing.
        progress.Report(New FfmpegInstallProgress With {.Stage = stage, .Percent = Math.Max(0, Math.Min(100, percent)), .Details = detail})
    End Sub

    Public Shared Async Function EnsureInstalledAsync(progress As IProgress(Of FfmpegInstallProgress), cancellation As Threading.CancellationToken) As Task(Of String)
        ' The 64-bit check runs before the install check, so on a 32-bit OS this throws even if
        ' executables are already present.
        If Not Environment.Is64BitOperatingSystem Then
            Throw New PlatformNotSupportedException("FFmpeg 자동 설치는 64비트 Windows 10/11에서 지원됩니다.")
        End If

        Dim installed As String = InstalledExecutable()
        If installed.Length > 0 Then
            Notify(progress, "FFmpeg 준비 완료", 100, "이미 설치된 실행 파일을 사용합니다.")
            Return installed
        End If

        Dim root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VideoWatermarkPRO", "runtime")
        Directory.CreateDirectory(root)
        ' A GUID in "N" format gives each call its own working folder. Concurrent installs
        ' therefore never share a zip path, and FileMode.CreateNew later cannot collide.
        Dim installWork As String = Path.Combine(root, "install_" & Guid.NewGuid().ToString("N"))
        Dim extractRoot As String = Path.Combine(installWork, "ffmpeg")
        Directory.CreateDirectory(extractRoot)
        Dim archivePath As String = Path.Combine(installWork, "essentials.zip")
        Dim expectedHash As String = String.Empty

        Try
            Notify(progress, "FFmpeg 확인", 0, "배포처의 SHA-256 검증값을 확인 중입니다.")
            Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = True})
                ' The default 100-second client timeout would abort a large download. With an
                ' infinite timeout, the cancellation token is the only way to stop a stalled
                ' transfer.
                client.Timeout = Threading.Timeout.InfiniteTimeSpan
                client.DefaultRequestHeaders.UserAgent.ParseAdd("VideoWatermarkPRO/1.0.8")

                ' ResponseContentRead buffers the small checksum file whole. The archive request
                ' below uses ResponseHeadersRead so it can be streamed to disk.
                Using response As HttpResponseMessage = Await client.GetAsync(ChecksumUrl, HttpCompletionOption.ResponseContentRead, cancellation).ConfigureAwait(False)
                    response.EnsureSuccessStatusCode()
                    RequireHttps(response)
                    Dim checksumText As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    ' Takes the first standalone run of 64 hex digits anywhere in the text, so a
                    ' line like "<hash> *file.zip" works. Lowercasing it matches the format of the
                    ' computed hash.
                    Dim match As Match = Regex.Match(checksumText, "\b[a-fA-F0-9]{64}\b", RegexOptions.CultureInvariant)
                    If Not match.Success Then Throw New InvalidDataException("공개 SHA-256 검증값을 읽을 수 없습니다.")
                    expectedHash = match.Value.ToLowerInvariant()
                End Using

                cancellation.ThrowIfCancellationRequested()
                Notify(progress, "FFmpeg 다운로드", 1, "FFmpeg Windows Essentials 패키지를 내려받는 중입니다.")

                Using response As HttpResponseMessage = Await client.GetAsync(ArchiveUrl, HttpCompletionOption.ResponseHeadersRead, cancellation).ConfigureAwait(False)
                    response.EnsureSuccessStatusCode()
                    RequireHttps(response)

                    Dim totalBytes As Long? = response.Content.Headers.ContentLength
                    If totalBytes.HasValue AndAlso totalBytes.Value > MaximumArchiveBytes Then
                        Throw New InvalidDataException("다운로드 파일 크기가 허용 범위를 초과합니다.")
                    End If

                    Using input As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        Using archive As New FileStream(archivePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 131072, True)
                            Dim buffer As Byte() = New Byte(131071) {}
                            Dim downloaded As Long = 0L
                            Dim lastMegabyte As Long = -1L
                            Do
                                Dim readCount As Integer = Await input.ReadAsync(buffer, 0, buffer.Length, cancellation).ConfigureAwait(False)
                                If readCount = 0 Then Exit Do
                                Await archive.WriteAsync(buffer, 0, readCount, cancellation).ConfigureAwait(False)
                                downloaded += readCount
                                If downloaded > MaximumArchiveBytes Then Throw New InvalidDataException("다운로드 크기가 허용 범위를 초과합니다.")
                                ' The download phase maps to 0 to 80 percent. For example, 50 MB
                                ' of a 100 MB Content-Length gives 50*80\100 = 40. Without a
                                ' usable length, the report stays at a flat 10.
                                Dim percent As Integer = If(totalBytes.HasValue AndAlso totalBytes.Value > 0, CInt(Math.Min(80L, downloaded * 80L \ totalBytes.Value)), 10)
                                Dim mb As Long = downloaded \ (1024 * 1024)
                                ' A report is sent only when the whole-megabyte count changes,
                                ' which is roughly once every eight 128 KiB reads rather than on
                                ' every read.
                                If mb <> lastMegabyte Then
                                    lastMegabyte = mb
                                    Dim detail As String = (downloaded / (1024.0 * 1024.0)).ToString("N1") & " MB 다운로드"
                                    If totalBytes.HasValue Then detail &= " / " & (totalBytes.Value / (1024.0 * 1024.0)).ToString("N1") & " MB"
                                    Notify(progress, "FFmpeg 다운로드", percent, detail)
                                End If
                            Loop
                            ' When the server advertised a length, a short or long body is
                            ' rejected even if the loop ended normally.
                            If totalBytes.HasValue AndAlso totalBytes.Value <> downloaded Then Throw New InvalidDataException("다운로드 파일 크기가 맞지 않습니다.")
                        End Using
                    End Using
                End Using
            End Using

            cancellation.ThrowIfCancellationRequested()
            Notify(progress, "파일 무결성 검사", 82, "SHA-256 해시를 검증하고 있습니다.")
            Dim actualHash As String
            Using sha As SHA256 = SHA256.Create()
                Using archiveRead As FileStream = File.OpenRead(archivePath)
                    actualHash = BitConverter.ToString(sha.ComputeHash(archiveRead)).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
            ' The archive is extracted only when its hash equals the published value, so a
            ' tampered or truncated zip never reaches extraction.
            If Not String.Equals(expectedHash, actualHash, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("파일 검증에 실패했습니다. 안전을 위해 설치하지 않았습니다.")
            End If

            Notify(progress, "FFmpeg 설치", 87, "필요한 실행 파일 두 개를 추출합니다.")
            Using archiveRead As FileStream = File.OpenRead(archivePath)
                Using zip As New ZipArchive(archiveRead, ZipArchiveMode.Read, False)
                    Dim ffmpegEntry As ZipArchiveEntry = Nothing
                    Dim ffprobeEntry As ZipArchiveEntry = Nothing
                    ' Entries are matched by the path suffix "/bin/<name>.exe" after backslashes
                    ' are normalized. If several entries match, the last one in the archive wins.
                    For Each entry As ZipArchiveEntry In zip.Entries
                        Dim normalized As String = entry.FullName.Replace("\"c, "/"c)
                        If normalized.EndsWith("/bin/ffmpeg.exe", StringComparison.OrdinalIgnoreCase) Then
                            ffmpegEntry = entry
                        ElseIf normalized.EndsWith("/bin/ffprobe.exe", StringComparison.OrdinalIgnoreCase) Then
                            ffprobeEntry = entry
                        End If
                    Next
                    If ffmpegEntry Is Nothing OrElse ffprobeEntry Is Nothing Then Throw New InvalidDataException("압축 파일에 필요한 실행 파일이 없습니다.")
                    Await ExtractEntryAsync(ffmpegEntry, Path.Combine(extractRoot, "ffmpeg.exe"), cancellation).ConfigureAwait(False)
                    Notify(progress, "FFmpeg 설치", 93, "영상 분석 도구를 추출합니다.")
                    Await ExtractEntryAsync(ffprobeEntry, Path.Combine(extractRoot, "ffprobe.exe"), cancellation).ConfigureAwait(False)
                End Using
            End Using

            cancellation.ThrowIfCancellationRequested()
            Notify(progress, "설치 검사", 97, "실행 가능 여부를 확인 중입니다.")
            CheckExecutable(Path.Combine(extractRoot, "ffmpeg.exe"), cancellation)
            CheckExecutable(Path.Combine(extractRoot, "ffprobe.exe"), cancellation)

            ' If another run finished the install in the meantime, that install is returned and
            ' this run's files are discarded by the Finally block. An incomplete install folder is
            ' deleted first, because Directory.Move needs a target that does not exist.
            If Directory.Exists(InstallDirectory) Then
                Dim alreadyInstalled As String = InstalledExecutable()
                If alreadyInstalled.Length > 0 Then Return alreadyInstalled
                Directory.Delete(InstallDirectory, True)
            End If

            Directory.Move(extractRoot, InstallDirectory)
            Notify(progress, "FFmpeg 준비 완료", 100, "자동 설치가 완료됐습니다. 인코딩을 시작할 수 있습니다.")
            Return Path.Combine(InstallDirectory, "ffmpeg.exe")
        Finally
            ' Cleanup failures from locked or protected files are swallowed, so they never replace
            ' the returned path or the exception already propagating.
            Try
                If Directory.Exists(installWork) Then Directory.Delete(installWork, True)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Function

    Private Shared Async Function ExtractEntryAsync(entry As ZipArchiveEntry, filename As String, cancellation As Threading.CancellationToken) As Task
        ' ZipArchiveEntry.Length is the uncompressed size. Zero, negative or oversized entries are
        ' rejected before anything is written.
        If entry.Length <= 0 OrElse entry.Length > MaximumExecutableBytes Then
            Throw New InvalidDataException("비정상적인 FFmpeg 실행 파일 크기입니다.")
        End If
        Using input As Stream = entry.Open()
            Using output As New FileStream(filename, FileMode.CreateNew, FileAccess.Write, FileShare.None, 131072, True)
                Await input.CopyToAsync(output, 131072, cancellation).ConfigureAwait(False)
            End Using
        End Using
        ' Comparing the written file with the declared uncompressed size catches a short copy that
        ' ended without an error.
        If New FileInfo(filename).Length <> entry.Length Then Throw New InvalidDataException("추출된 실행 파일 크기가 일치하지 않습니다.")
    End Function

End Class
