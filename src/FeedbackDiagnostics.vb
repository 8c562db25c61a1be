''' <summary>
''' Keeps a short, lock-protected history of recent error kinds and turns it into a diagnostics
''' block for feedback text. Record appends to the shared queue and Snapshot copies it, both under a
''' lock on that queue, so calls from different threads can overlap.
''' </summary>
Public NotInheritable Class FeedbackDiagnostics
    Private Shared ReadOnly recent As New Queue(Of String)()
    Private Sub New()
    End Sub
    Public Shared Sub Record(operation As String, errorValue As Exception)
        If errorValue Is Nothing Then Return
        ' Only the three listed operation labels pass through; any other text becomes a generic
        ' label. Only the exception's type name is stored, never its message.
        Dim safeOperation = If(operation = "영상 인코딩" OrElse operation = "미리보기" OrElse operation = "영상 추가", operation, "영상 처리")
        SyncLock recent
            recent.Enqueue(DateTime.Now.ToString("HH:mm:ss") & " " & safeOperation & " · " & errorValue.GetType().Name)
            ' Trims from the oldest end, so a 21st entry pushes out the first and 20 remain.
            While recent.Count > 20 : recent.Dequeue() : End While
        End SyncLock
    End Sub
    Public Shared Function Snapshot(screenName As String) As String
        ' Screen names outside the six listed ones are replaced by the default screen name.
        Dim screen = If(Array.IndexOf({"영상 작업 관리", "워터마크 보호 설정", "출력 및 인코딩", "영상 미리보기", "처리 로그", "사용 가이드"}, screenName) >= 0, screenName, "영상 작업 관리")
        Dim errors As String
        SyncLock recent : errors = If(recent.Count = 0, "기록된 오류 없음", String.Join(Environment.NewLine, recent.ToArray())) : End SyncLock
        Return "[진단 정보]" & Environment.NewLine &
            "화면: " & screen & Environment.NewLine &
            "Windows: " & Environment.OSVersion.VersionString & " / .NET: " & Environment.Version.ToString() & Environment.NewLine &
            errors
    End Function
End Class
