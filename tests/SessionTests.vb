Imports System.IO
Imports System.Net

''' <summary>
''' Exercises ApiSession and UpdateService against FakeServer replies. Bar replies separate fields
''' with a full-width vertical bar and carry text inside msg(...).
''' </summary>
Public Class SessionTests
    <Fact>
    Public Sub UpdateCheckAcceptsOnlyHttpsDownloadsOnTheUpdateHost()
        Dim url = "https://eltatec.store/download/VideoWatermarkPRO.zip"
        ' The URL is taken from inside msg(...) of a true reply, and a reply wrapped in double
        ' quotes gives the same result.
        Assert.Equal(url, UpdateService.ParseDownloadUrl("true｜msg(" & url & ")"))
        Assert.Equal(url, UpdateService.ParseDownloadUrl("""true｜msg(" & url & ")"""))
        ' Each rejected URL differs from the accepted one in a single way: plain http, another
        ' host, an explicit port, user info, or a path outside /download/. Every one of them
        ' yields an empty string rather than an exception.
        For Each rejected In {"http://eltatec.store/download/a.zip", "https://other.example/download/a.zip", "https://eltatec.store:8443/download/a.zip",
                              "https://user@eltatec.store/download/a.zip", "https://eltatec.store/files/a.zip"}
            Assert.Equal("", UpdateService.ParseDownloadUrl("true｜msg(" & rejected & ")"))
        Next
        ' A bare URL without the true and msg(...) wrapping is not accepted either.
        Assert.Equal("", UpdateService.ParseDownloadUrl(url))
    End Sub

    <Fact>
    Public Async Function SignInSucceedsOnlyOnAWellFormedTrueAnswer() As Task
        Dim server As New FakeServer()
        Using session As New ApiSession(server)
            ' A blank ID after trimming, or an empty password, fails before any request is sent,
            ' so server.Requests stays empty.
            Assert.Equal("아이디와 비밀번호를 입력하세요.", (Await session.LoginAsync(" ", "pw")).Message)
            Assert.False((Await session.LoginAsync("user", "")).Success)
            Assert.Empty(server.Requests)

            ' A true reply with three fields and a slash-separated expiry still fails. The session
            ' keeps an empty LoginId and no expiration, so a failed login leaves no state behind.
            server.Reply = "true｜2027/01/31｜tok"
            Assert.False((Await session.LoginAsync("user", "pw")).Success)
            Assert.Equal("", session.LoginId)
            Assert.Null(session.Expiration)
            ' A false reply passes its msg(...) text through as the result message.
            server.Reply = "false｜msg(비밀번호가 틀렸습니다)"
            Assert.Equal("비밀번호가 틀렸습니다", (Await session.LoginAsync("user", "pw")).Message)
            ' HTTP 500 produces two nested prefixes, the inner one naming the status code, and
            ' leaves the session unauthenticated.
            server.Status = HttpStatusCode.InternalServerError
            Assert.Equal("인증 서버 통신 오류: 인증 서버 HTTP 오류: 500", (Await session.LoginAsync("user", "pw")).Message)
            Assert.False(session.IsAuthenticated)

            server.Status = HttpStatusCode.OK
            ' The accepted shape is true, an expiry in yyyy-MM-dd HH:mm:ss form, a token and a
            ' program name. The login ID is stored trimmed.
            server.Reply = "true｜2027-01-31 12:00:00｜tok｜Video Watermark PRO Plus"
            Assert.True((Await session.LoginAsync(" user ", "pw")).Success)
            Assert.True(session.IsAuthenticated)
            Assert.Equal("user", session.LoginId)
            Assert.Equal(New Date(2027, 1, 31, 12, 0, 0), session.Expiration.Value)
            Assert.Equal("Video Watermark PRO Plus", session.LicensedProgramName)
            ' FakeServer records only the last URI segment, so "Login" is the endpoint name.
            Assert.StartsWith("Login {", server.Requests.Last())
        End Using
    End Function

    <Fact>
    Public Async Function RejectedSessionIsClosedOnceOnLogout() As Task
        Dim server As New FakeServer()
        Using session = Await SignIn(server)
            ' A false reply to validation returns its message and drops authentication.
            server.Reply = "false｜msg(이용기간 만료)"
            Assert.Equal("이용기간 만료", (Await session.ValidateAsync()).Message)
            Assert.False(session.IsAuthenticated)
            ' Two logouts send one request, to the Session endpoint with type Closed and the token
            ' from sign-in. The token is therefore kept after validation fails, and the close is
            ' not repeated.
            server.Requests.Clear()
            Await session.LogoutAsync()
            Await session.LogoutAsync()
            Assert.Single(server.Requests)
            Assert.StartsWith("Session ", server.Requests(0))
            Assert.Contains("""type"":""Closed""", server.Requests(0))
            Assert.Contains("""sessionToken"":""tok""", server.Requests(0))
        End Using
    End Function

    <Fact>
    Public Async Function FeedbackIsSentWithTheSessionAndItsReplyIsRead() As Task
        Dim server As New FakeServer()
        Dim draft As New FeedbackDraft With {.Category = "bug", .Subject = "title", .Message = " details ", .Contact = "me@mail.test"}
        Using signedOut As New ApiSession(server)
            ' Feedback needs a signed-in session; without one, SubmitFeedbackAsync throws
            ' InvalidOperationException.
            Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() signedOut.SubmitFeedbackAsync(draft))
        End Using
        Using session = Await SignIn(server)
            ' Feedback replies are JSON rather than the bar format, and feedbackId is read as a
            ' Long.
            server.Reply = "{""success"":true,""feedbackId"":42,""message"":""ok""}"
            Assert.Equal(42L, (Await session.SubmitFeedbackAsync(draft)).FeedbackId)
            ' The body carries the login ID and token alongside the draft fields, with the message
            ' trimmed.
            For Each field In {"""id"":""user""", """sessionToken"":""tok""", """category"":""bug""", """subject"":""title""", """message"":""details""", """contact"":""me@mail.test"""}
                Assert.Contains(field, server.Requests.Last())
            Next
            Assert.StartsWith("Feedback ", server.Requests.Last())
            ' A false bar reply becomes the exception message, while an unparseable reply raises
            ' an exception starting with a fixed Korean prefix.
            server.Reply = "false｜msg(중복 접수)"
            Assert.Equal("중복 접수", (Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() session.SubmitFeedbackAsync(draft))).Message)
            server.Reply = "<html>"
            Assert.StartsWith("서버 응답을 확인할 수 없습니다.", (Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() session.SubmitFeedbackAsync(draft))).Message)
        End Using

        ' PrepareMessage rejects a blank message and one of 10001 characters.
        Assert.Throws(Of ArgumentException)(Function() New FeedbackDraft With {.Message = "  "}.PrepareMessage())
        Assert.Throws(Of ArgumentException)(Function() New FeedbackDraft With {.Message = New String("x"c, 10001)}.PrepareMessage())
        ' With IncludeDiagnostics set, the text is followed by a blank line, a diagnostics block
        ' with the screen name, and the recorded failure as the step and the exception type name
        ' joined by a middle dot.
        FeedbackDiagnostics.Record("영상 인코딩", New IOException())
        Dim text = New FeedbackDraft With {.Message = "내용", .IncludeDiagnostics = True, .ScreenName = "처리 로그"}.PrepareMessage()
        Assert.StartsWith("내용" & Environment.NewLine & Environment.NewLine & "[진단 정보]", text)
        Assert.Contains("화면: 처리 로그", text)
        Assert.Contains("영상 인코딩 · IOException", text)
    End Function
End Class
