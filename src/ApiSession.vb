' Keeps a client-side login session with a remote authentication API and submits improvement
' requests for the logged-in user. LoginAsync stores the user id, session token, expiry and
' program name from the server's reply. ValidateAsync and LogoutAsync reuse that token, and
' SubmitFeedbackAsync requires it. Each public operation that reads or changes this state first
' takes the single-slot semaphore, so these calls run one at a time. Server replies are text
' fields split on a fullwidth vertical bar, sometimes wrapped as a JSON string, and the first
' field carries true or false; feedback replies may also be a JSON object.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' 사용자 계정 인증 및 개선 요청 전송을 담당하는 세션 클래스입니다.
''' </summary>
Public NotInheritable Class ApiSession
    Implements IDisposable

    ''' <summary>
    ''' Sent in every login, session and feedback request to identify this program to the server.
    ''' </summary>
    Public Const ProgramId As Integer = 35

    Private Const ApiBaseUrl As String = "https://service.example/api/"
    ''' <summary>
    ''' The reply delimiter is the fullwidth vertical bar (U+FF5C), not the ASCII pipe, so a reply
    ''' such as "false｜msg(x)" splits into two fields.
    ''' </summary>
    Private Const Separator As String = "｜"

    Private ReadOnly client As HttpClient
    ''' <summary>
    ''' Single-slot semaphore that serializes login, validation, logout and feedback, so the session
    ''' fields below are never read and written by two calls at once.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Set only by a successful login; cleared by a rejected validation, any validation exception,
    ''' or logout.
    ''' </summary>
    Private loggedIn As Boolean
    Private userId As String = ""
    Private sessionToken As String = ""
    ''' <summary>
    ''' Default name, kept or restored whenever a login reply has no usable fourth field.
    ''' </summary>
    Private programName As String = "Video Watermark PRO"
    ''' <summary>
    ''' Nothing means the server sent no expiry field.
    ''' </summary>
    Private expiry As Date? = Nothing
    Private disposed As Boolean

    Public Sub New()
        ' Redirects are disabled, so a 3xx reply counts as a non-success status and SendAsync
        ' throws instead of following it.
        Me.New(New HttpClientHandler() With {
            .AllowAutoRedirect = False
        })
    End Sub

    Friend Sub New(handler As HttpMessageHandler)
        client = New HttpClient(handler)
        ' A request still pending after 12 seconds is cancelled and surfaces as
        ' TaskCanceledException, which FailureMessage and SubmitFeedbackAsync turn into timeout
        ' messages.
        client.Timeout = TimeSpan.FromSeconds(12)
        ' ToString(3) gives major.minor.build; feedback requests send the full four-part version
        ' instead.
        client.DefaultRequestHeaders.TryAddWithoutValidation(
            "User-Agent",
            "VideoWatermarkPRO/" & GetType(ApiSession).Assembly.GetName().Version.ToString(3)
        )
    End Sub

    Public ReadOnly Property IsAuthenticated As Boolean
        Get
            Return loggedIn
        End Get
    End Property

    Public ReadOnly Property LoginId As String
        Get
            Return userId
        End Get
    End Property

    Public ReadOnly Property LicensedProgramName As String
        Get
            Return programName
        End Get
    End Property

    Public ReadOnly Property Expiration As Date?
        Get
            Return expiry
        End Get
    End Property

    ''' <summary>
    ''' Empty input throws. A reply enclosed in double quotes is decoded as a JSON string literal
    ''' first, so escapes become real characters. Splitting with None keeps empty fields, so indices
    ''' stay fixed: "true｜｜tok" gives three fields with an empty second one.
    ''' </summary>
    Private Shared Function ParseFields(response As String) As String()
        If String.IsNullOrWhiteSpace(response) Then
            Throw New InvalidDataException("인증 서버가 빈 응답을 반환했습니다.")
        End If

        Dim payload = response.Trim()
        If payload.StartsWith("""", StringComparison.Ordinal) AndAlso
           payload.EndsWith("""", StringComparison.Ordinal) Then
            Dim serializer As New DataContractJsonSerializer(GetType(String))
            Using ms As New MemoryStream(Encoding.UTF8.GetBytes(payload))
                payload = CStr(serializer.ReadObject(ms))
            End Using
        End If

        ' Checked again because a reply of just two quote characters decodes to an empty string.
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New InvalidDataException("인증 서버 응답이 비어 있습니다.")
        End If

        Return payload.Split(New String() {Separator}, StringSplitOptions.None)
    End Function

    ''' <summary>
    ''' True only when the trimmed first field equals "true" in any casing; an empty array or any
    ''' other text counts as failure.
    ''' </summary>
    Private Shared Function IsTrueResponse(fields As String()) As Boolean
        Return fields.Length > 0 AndAlso String.Equals(fields(0).Trim(), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The second field holds the server's message, with any msg(...) wrapper stripped: "msg(Bad
    ''' id)" has length 11, so Substring(4, 6) yields "Bad id". The Length &gt; 5 test leaves
    ''' "msg()" unchanged. A blank result falls back to the caller's text.
    ''' </summary>
    Private Shared Function ServerMessage(fields As String(), fallback As String) As String
        If fields.Length < 2 Then Return fallback

        Dim message = fields(1).Trim()
        If message.StartsWith("msg(", StringComparison.OrdinalIgnoreCase) AndAlso
           message.EndsWith(")", StringComparison.Ordinal) AndAlso message.Length > 5 Then
            message = message.Substring(4, message.Length - 5)
        End If
        Return If(String.IsNullOrWhiteSpace(message), fallback, message)
    End Function

    ''' <summary>
    ''' A missing or blank field means no expiry. A field that is present but not exactly yyyy-MM-dd
    ''' HH:mm:ss throws InvalidDataException, which the callers' catch blocks turn into a failed
    ''' result. The parsed value is taken as local time.
    ''' </summary>
    Private Shared Function ParseExpiry(fields As String(), index As Integer) As Date?
        If fields.Length <= index OrElse String.IsNullOrWhiteSpace(fields(index)) Then Return Nothing
        Dim parsed As Date
        If Not Date.TryParseExact(
            fields(index).Trim(),
            "yyyy-MM-dd HH:mm:ss",
            CultureInfo.InvariantCulture,
            DateTimeStyles.AssumeLocal,
            parsed
        ) Then
            Throw New InvalidDataException("인증 서버 이용기간 형식이 올바르지 않습니다.")
        End If
        Return parsed
    End Function

    Private Shared Function FailureMessage(ex As Exception) As String
        If TypeOf ex Is TaskCanceledException Then
            Return "인증 서버 응답 시간이 초과되었습니다. 네트워크를 확인하세요."
        End If
        Return "인증 서버 통신 오류: " & ex.Message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag makes repeated Dispose calls no-ops; the session methods also check it after
        ' acquiring the gate.
        If disposed Then Return
        disposed = True
        client.Dispose()
        gate.Dispose()
    End Sub

    ''' <summary>
    ''' Accepts three reply shapes: a JSON string literal, which is unwrapped and examined again; a
    ''' JSON object, deserialized directly into FeedbackResult; or delimited fields whose first
    ''' field is true or false. Empty input, input over 65536 characters, any other shape, and each
    ''' of the caught parse exceptions all end at the InvalidOperationException below.
    ''' </summary>
    Private Shared Function ParseFeedback(raw As String) As FeedbackResult
        Try
            Dim payload = If(raw, "").Trim()
            If payload.Length = 0 OrElse payload.Length > 65536 Then
                Throw New InvalidDataException()
            End If

            ' Only the leading quote is checked here, unlike ParseFields; a malformed literal
            ' fails inside the serializer and is caught below.
            If payload.StartsWith("""", StringComparison.Ordinal) Then
                Using ms As New MemoryStream(Encoding.UTF8.GetBytes(payload))
                    Dim strSerializer As New DataContractJsonSerializer(GetType(String))
                    payload = CStr(strSerializer.ReadObject(ms)).Trim()
                End Using
            End If

            If payload.StartsWith("{", StringComparison.Ordinal) Then
                Using ms As New MemoryStream(Encoding.UTF8.GetBytes(payload))
                    Dim feedbackSerializer As New DataContractJsonSerializer(GetType(FeedbackResult))
                    Return DirectCast(feedbackSerializer.ReadObject(ms), FeedbackResult)
                End Using
            End If

            ' Split yields at least one element, so fields(0) exists; a first field other than
            ' true or false falls through to the final throw.
            Dim fields = payload.Split(New String() {Separator}, StringSplitOptions.None)
            If String.Equals(fields(0).Trim(), "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(fields(0).Trim(), "false", StringComparison.OrdinalIgnoreCase) Then
                Return New FeedbackResult With {
                    .Success = IsTrueResponse(fields),
                    .Message = ServerMessage(fields, "개선 요청 접수 결과")
                }
            End If
        Catch ex As Exception When TypeOf ex Is SerializationException OrElse
                                   TypeOf ex Is InvalidDataException OrElse
                                   TypeOf ex Is XmlException OrElse
                                   TypeOf ex Is NullReferenceException
        End Try
        Throw New InvalidOperationException("서버 응답을 확인할 수 없습니다. 접수 여부를 확인한 뒤 다시 시도해주세요.")
    End Function

    ''' <summary>
    ''' Blank credentials are rejected before the gate is taken.
    ''' </summary>
    Public Async Function LoginAsync(id As String, password As String) As Task(Of ApiResult)
        If String.IsNullOrWhiteSpace(id) OrElse String.IsNullOrWhiteSpace(password) Then
            Return New ApiResult(False, "아이디와 비밀번호를 입력하세요.", Nothing)
        End If

        Await gate.WaitAsync().ConfigureAwait(False)
        Try
            If disposed Then Return New ApiResult(False, "API 연결이 종료되었습니다.", Nothing)
            ' A second login is refused while one is active. After a failed validation loggedIn is
            ' false, so logging in again replaces the old token.
            If loggedIn Then Return New ApiResult(False, "이미 로그인되어 있습니다.", Nothing)

            Dim request As New UserApiRequest With {
                .RequestType = "login",
                .UserId = id.Trim(),
                .Password = password,
                .ProgramId = ProgramId,
                .SessionToken = ""
            }

            Dim fields = ParseFields(Await SendAsync("Login", request).ConfigureAwait(False))
            If Not IsTrueResponse(fields) Then
                Return New ApiResult(False, ServerMessage(fields, "로그인에 실패했습니다."), Nothing)
            End If

            ' A successful reply carries the expiry in field 1, the required token in field 2 and
            ' an optional program name in field 3.
            If fields.Length < 3 OrElse String.IsNullOrWhiteSpace(fields(2)) Then
                Return New ApiResult(False, "서버에서 유효한 세션 토큰을 받지 못했습니다.", Nothing)
            End If

            ' The expiry is parsed before any field is assigned, so a malformed date throws into
            ' the catch and leaves the previous session state unchanged.
            Dim parsedExpiry = ParseExpiry(fields, 1)
            userId = id.Trim()
            sessionToken = fields(2).Trim()
            expiry = parsedExpiry
            programName = If(fields.Length > 3 AndAlso Not String.IsNullOrWhiteSpace(fields(3)),
                             fields(3).Trim(), "Video Watermark PRO")
            loggedIn = True
            Return New ApiResult(True, "로그인되었습니다.", expiry)
        Catch ex As Exception
            Return New ApiResult(False, FailureMessage(ex), Nothing)
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Asks the server whether the stored token is still valid and refreshes the expiry from field
    ''' 1 of the reply.
    ''' </summary>
    Public Async Function ValidateAsync() As Task(Of ApiResult)
        Await gate.WaitAsync().ConfigureAwait(False)
        Try
            If disposed OrElse Not loggedIn OrElse sessionToken.Length = 0 Then
                Return New ApiResult(False, "인증된 로그인 정보가 없습니다.", Nothing)
            End If

            Dim request As New UserApiRequest With {
                .RequestType = "Session",
                .UserId = userId,
                .Password = "",
                .ProgramId = ProgramId,
                .SessionToken = sessionToken
            }

            Dim fields = ParseFields(Await SendAsync("Session", request).ConfigureAwait(False))
            If Not IsTrueResponse(fields) Then
                ' A server rejection ends the local login but keeps the token, so LogoutAsync can
                ' still send the close notice.
                loggedIn = False
                Return New ApiResult(False, ServerMessage(fields, "서버에서 세션을 종료했습니다."), Nothing)
            End If

            expiry = ParseExpiry(fields, 1)
            Return New ApiResult(True, "세션 정상", expiry)
        Catch ex As Exception
            ' Network errors, timeouts and malformed replies also end the local login.
            loggedIn = False
            Return New ApiResult(False, FailureMessage(ex), Nothing)
        Finally
            gate.Release()
        End Try
    End Function

    Public Async Function LogoutAsync() As Task
        Await gate.WaitAsync().ConfigureAwait(False)
        Try
            ' Runs even when loggedIn is already false, as long as a token remains.
            If disposed OrElse sessionToken.Length = 0 Then Return
            Dim request As New UserApiRequest With {
                .RequestType = "Closed",
                .UserId = userId,
                .Password = "",
                .ProgramId = ProgramId,
                .SessionToken = sessionToken
            }
            ' Cleared before sending, so the session reads as logged out even if the send throws.
            loggedIn = False
            Try
                Await SendAsync("Session", request).ConfigureAwait(False)
            Catch ex As Exception
                ' 종료 통보가 실패해도 클라이언트에서는 로그아웃 처리
            Finally
                ' The token is erased in every case, which makes a second LogoutAsync return at
                ' the check above.
                sessionToken = ""
            End Try
        Finally
            gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Serializes the request to JSON, posts it to the base address plus the endpoint, and returns
    ''' the raw body. Any non-success status, including redirects, throws with the numeric code.
    ''' Every caller invokes it while holding the gate.
    ''' </summary>
    Private Async Function SendAsync(endpoint As String, request As UserApiRequest) As Task(Of String)
        Dim serializer As New DataContractJsonSerializer(GetType(UserApiRequest))
        Dim json As String
        Using requestStream As New MemoryStream()
            serializer.WriteObject(requestStream, request)
            json = Encoding.UTF8.GetString(requestStream.ToArray())
        End Using
        Using content As New StringContent(json, Encoding.UTF8, "application/json")
            Using response = Await client.PostAsync(ApiBaseUrl & endpoint, content).ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("인증 서버 HTTP 오류: " & CInt(response.StatusCode).ToString(CultureInfo.InvariantCulture))
                End If
                Return Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds the request outside the gate, then adds the id and token inside it once an active
    ''' session is confirmed, so both come from the current session. Unlike the other methods,
    ''' failures are thrown as InvalidOperationException instead of being returned.
    ''' </summary>
    Public Async Function SubmitFeedbackAsync(draft As FeedbackDraft) As Task(Of FeedbackResult)
        If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))
        Dim content = draft.PrepareMessage()
        Dim request As New FeedbackRequest With {
            .Category = If(draft.Category, "").Trim(),
            .Subject = If(draft.Subject, "").Trim(),
            .Message = content,
            .Contact = If(draft.Contact, "").Trim(),
            .ProductId = ProgramId,
            .Version = GetType(ApiSession).Assembly.GetName().Version.ToString()
        }
        ' Client local time, in the same format the server uses for the expiry.
        request.ClientTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

        Await gate.WaitAsync().ConfigureAwait(False)
        Try
            If disposed OrElse Not loggedIn OrElse String.IsNullOrWhiteSpace(sessionToken) Then
                Throw New InvalidOperationException("로그인 세션을 확인할 수 없습니다. 다시 로그인해주세요.")
            End If

            request.Id = userId
            request.Token = sessionToken
            Dim serializer As New DataContractJsonSerializer(GetType(FeedbackRequest))
            Dim json As String
            Using requestStream As New MemoryStream()
                serializer.WriteObject(requestStream, request)
                json = Encoding.UTF8.GetString(requestStream.ToArray())
            End Using
            Using body As New StringContent(json, Encoding.UTF8, "application/json")
                Using response = Await client.PostAsync(ApiBaseUrl & "Feedback", body).ConfigureAwait(False)
                    ' The body is read before the status check so that an error reply's server
                    ' message can become the exception text; if the body cannot be parsed, the
                    ' exception from ParseFeedback propagates instead.
                    Dim raw = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Dim result = ParseFeedback(raw)
                    If Not response.IsSuccessStatusCode OrElse Not result.Success Then
                        Throw New InvalidOperationException(
                            If(String.IsNullOrWhiteSpace(result.Message), "개선 요청을 접수하지 못했습니다.", result.Message))
                    End If
                    Return result
                End Using
            End Using
        Catch ex As TaskCanceledException
            Throw New InvalidOperationException("응답 시간이 초과되어 접수 여부가 불확실합니다. 중복 접수를 피하려면 접수 여부를 확인한 뒤 다시 시도하세요.", ex)
        Catch ex As HttpRequestException
            Throw New InvalidOperationException("서버 연결이 끊겨 접수 여부가 불확실합니다. 연결과 접수 여부를 확인해주세요.", ex)
        Finally
            gate.Release()
        End Try
    End Function

End Class
