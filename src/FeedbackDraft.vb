''' <summary>
''' Holds the user's feedback fields and turns them into the final message text. PrepareMessage
''' validates the fields and can append FeedbackDiagnostics.Snapshot for ScreenName.
''' </summary>
Public NotInheritable Class FeedbackDraft
    Public Property Category As String = "기능 개선"
    Public Property Subject As String = ""
    Public Property Message As String = ""
    Public Property Contact As String = ""
    Public Property IncludeDiagnostics As Boolean
    Public Property ScreenName As String = "영상 작업 관리"
    Friend Function PrepareMessage() As String
        Dim text = If(Message, "").Trim()
        If text.Length = 0 Then Throw New ArgumentException("개선 요청 내용을 입력하세요.")
        ' Limits are checked on trimmed values, so leading and trailing spaces do not count toward
        ' 50 or 200.
        If If(Category, "").Trim().Length > 50 OrElse If(Subject, "").Trim().Length > 200 OrElse If(Contact, "").Trim().Length > 200 Then Throw New ArgumentException("분류는 50자, 제목과 연락처는 200자 이하로 입력하세요.")
        If IncludeDiagnostics Then text &= Environment.NewLine & Environment.NewLine & FeedbackDiagnostics.Snapshot(ScreenName)
        ' Checked after diagnostics are appended, so a message that passes without them can fail
        ' with them.
        If text.Length > 10000 Then Throw New ArgumentException("진단 정보를 포함한 내용은 10,000자 이하로 입력하세요. 내용을 줄이거나 진단 정보 포함을 해제하세요.")
        Return text
    End Function
End Class
