Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared set-up: stubs/ goes on PATH so the program finds ffmpeg.exe and ffprobe.exe, and the
''' program's records (LocalApplicationData) and outputs go under a temporary folder.
''' </summary>
Friend Module TestEnvironment
    ''' <summary>
    ''' Module fields initialise in textual order, so Root and XDG_DATA_HOME are set before the
    ''' fields below read Root.
    ''' </summary>
    Public ReadOnly Root As String = Prepare()
    ''' <summary>
    ''' FindStubs also prepends the stubs folder to PATH, and Ffmpeg and Ffprobe are built from its
    ''' result.
    ''' </summary>
    Public ReadOnly StubsDirectory As String = FindStubs()
    Public ReadOnly Ffmpeg As String = Path.Combine(StubsDirectory, "ffmpeg.exe")
    Public ReadOnly Ffprobe As String = Path.Combine(StubsDirectory, "ffprobe.exe")
    ' Clips are made once with FFmpeg's lavfi sources: one with audio, one with a moving white box.
    Public ReadOnly ClipWithAudio As New Lazy(Of String)(Function() MakeClip("clip.mp4", "-f lavfi -i testsrc2=size=320x240:rate=15:duration=3 -f lavfi -i sine=duration=3 -c:a aac"))
    Public ReadOnly MovingBoxClip As New Lazy(Of String)(Function() MakeClip("box.mp4", "-f lavfi -i ""color=black:size=320x240:rate=10:duration=4[bg];color=white:size=40x40:rate=10:duration=4[box];[bg][box]overlay=x='20+t*60':y=100"""))
    ''' <summary>
    ''' One real export of the audio clip with default NewOptions, shared by the tests that inspect
    ''' its output and records.
    ''' </summary>
    Public ReadOnly Exported As New Lazy(Of ExportResult)(Function() ExportService.ProcessVideo(ClipWithAudio.Value, NewOptions(), CancellationToken.None, Nothing))

    Private Function Prepare() As String
        ' Each run starts from an empty folder, so records from an earlier run never count.
        Dim folder = Path.Combine(Path.GetTempPath(), "VideoWatermarkPRO.Tests")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        ' On Unix, .NET resolves LocalApplicationData from XDG_DATA_HOME, so history and key
        ' records land inside this folder.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(folder, "data"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function FindStubs() As String
        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test binaries until a folder holding stubs/ffmpeg.exe appears. If none
        ' exists, folder.Parent becomes Nothing and the loop fails with a NullReferenceException.
        Do Until File.Exists(Path.Combine(folder.FullName, "stubs", "ffmpeg.exe"))
            folder = folder.Parent
        Loop
        Dim stubs = Path.Combine(folder.FullName, "stubs")
        ' Putting the stubs ahead of any other FFmpeg on PATH is what lets FindExecutable return
        ' Ffmpeg in VideoTests.
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Return stubs
    End Function

    Private Function MakeClip(name As String, sources As String) As String
        Dim target = Path.Combine(Root, name)
        ' -y overwrites a clip left in the folder, -shortest ends at the shorter input, and
        ' libx264 with yuv420p gives a plain H.264 file.
        FfmpegTools.RunCapture(Ffmpeg, "-v error -y " & sources & " -shortest -c:v libx264 -pix_fmt yuv420p " & FfmpegTools.QuotePath(target), CancellationToken.None, Root)
        Return target
    End Function

    Public Function NewOptions() As WatermarkOptions
        ' Every other option keeps its default, so tests take this and change single fields.
        Return New WatermarkOptions With {.Text = "© TEST", .Recipient = "QA team", .OutputDirectory = Path.Combine(Root, "out"), .FfmpegPath = Ffmpeg, .FfprobePath = Ffprobe}
    End Function

    ''' <summary>
    ''' Uses a four-field true reply so LoginAsync succeeds. The caller owns the returned session
    ''' and disposes it.
    ''' </summary>
    Public Async Function SignIn(server As FakeServer) As Task(Of ApiSession)
        Dim session As New ApiSession(server)
        server.Reply = "true｜2027-01-31 12:00:00｜tok｜Video Watermark PRO"
        Assert.True((Await session.LoginAsync("user", "pw")).Success)
        Return session
    End Function

    ''' <summary>
    ''' Depth-first search of the control tree, each parent before its children, in Controls order.
    ''' The button indexes used in InterfaceTests depend on this order.
    ''' </summary>
    Public Function FindAll(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)()
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(FindAll(Of T)(child))
        Next
        Return found
    End Function
End Module

''' <summary>Answers as the sign-in server would, and keeps each request as "endpoint body".</summary>
Friend NotInheritable Class FakeServer
    Inherits HttpMessageHandler

    Public ReadOnly Requests As New List(Of String)()
    Public Property Reply As String = ""
    Public Property Status As HttpStatusCode = HttpStatusCode.OK

    Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        ' Only the final path segment is kept, so recordings ignore the base URL. The body is read
        ' as text so tests can search its JSON.
        Requests.Add(request.RequestUri.Segments.Last() & " " & Await request.Content.ReadAsStringAsync())
        Return New HttpResponseMessage(Status) With {.Content = New StringContent(Reply)}
    End Function
End Class
