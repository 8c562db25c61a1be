Imports System.Net.Http
Imports System.Runtime.Serialization.Json

Public NotInheritable Class UpdateService
    Private Sub New()
    End Sub

    ' Extracts a usable download URL from either a bare response or a JSON-encoded string response.
    Public Shared Function ParseDownloadUrl(ByVal raw As String) As String
        If String.IsNullOrWhiteSpace(raw) Then
            Return ""
        End If

        Dim text As String = raw.Trim()

        ' Any failure to read a quoted body as a JSON string ends in an empty result rather than
        ' an exception.
        Try
            ' A body that begins with a double quote is read as a JSON string literal, so escapes
            ' such as \/ are undone before the prefix check; any other body is used as trimmed.
            If text.StartsWith("""", StringComparison.Ordinal) Then
                Using stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))
                    text = DirectCast(New DataContractJsonSerializer(GetType(String)).ReadObject(stream), String)
                End Using
            End If
        Catch ex As Exception
            Return ""
        End Try

        ' The prefix, including its full-width bar, matches without regard to case, and the text
        ' must close with ")"; anything else counts as "no URL".
        If Not text.StartsWith("true｜msg(", StringComparison.OrdinalIgnoreCase) OrElse Not text.EndsWith(")", StringComparison.Ordinal) Then
            Return ""
        End If

        ' The prefix is 9 characters, so for a 20-character text this takes Substring(9, 20 - 9 -
        ' 1 = 10): everything between the prefix and the final ")".
        Dim url As String = text.Substring("true｜msg(".Length, text.Length - "true｜msg(".Length - 1)
        Dim parsed As Uri = Nothing
        ' A URL passes only with the https scheme, the fixed host (case-insensitive), the default
        ' port, no user info, and a path starting with "/download/" (case-sensitive); each failed
        ' check yields "".
        If Not Uri.TryCreate(url, UriKind.Absolute, parsed) OrElse parsed.Scheme <> "https" OrElse Not String.Equals(parsed.Host, "eltatec.store", StringComparison.OrdinalIgnoreCase) OrElse Not parsed.IsDefaultPort OrElse parsed.UserInfo.Length > 0 OrElse Not parsed.AbsolutePath.StartsWith("/download/", StringComparison.Ordinal) Then
            Return ""
        End If

        ' AbsoluteUri returns the normalized form, not the extracted substring.
        Return parsed.AbsoluteUri
    End Function

    ' Queries the server for a new version, downloads the updater
    ' and launches it when the user agrees.
    Public Shared Function CheckAndLaunch() As Boolean
        ' Set only after the user says Yes, so the Catch block can tell a silent pre-prompt
        ' failure from one worth showing.
        Dim accepted As Boolean = False
        Try
            ' Blocking on the task works here because QueryAsync awaits with ConfigureAwait(False)
            ' and does not need the calling thread to continue. A non-empty result is the only
            ' sign that a newer version exists.
            Dim remote As String = QueryAsync("VideoWatermarkPRO", Application.ProductVersion, "pr").GetAwaiter().GetResult()
            If remote.Length = 0 Then Return False

            If MessageBox.Show(
                "새 버전이 있습니다. 지금 업데이트하시겠습니까?" & Environment.NewLine &
                "업데이트가 끝나면 프로그램이 다시 실행됩니다.",
                "Video Watermark PRO 업데이트",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Information) <> DialogResult.Yes Then
                Return False
            End If
            accepted = True

            ' A second query, keyed to the updater and the "down" kind with an empty version,
            ' supplies the updater's own download URL. It passes the same URL checks.
            Dim downloadUrl As String = QueryAsync("eltatec_updater", "", "down").GetAwaiter().GetResult()
            If downloadUrl.Length = 0 Then
                Throw New System.IO.IOException("업데이터 주소를 확인할 수 없습니다.")
            End If

            Dim downloadHandler As New HttpClientHandler()
            ' With redirects off, a 3xx answer is a non-success status, so GetByteArrayAsync
            ' throws, the error is shown and the method returns False.
            downloadHandler.AllowAutoRedirect = False

            Dim bytes() As Byte
            Using downloadClient As New HttpClient(downloadHandler)
                ' This download gets 30 seconds, longer than the 8 seconds each API query gets.
                downloadClient.Timeout = TimeSpan.FromSeconds(30)
                bytes = downloadClient.GetByteArrayAsync(downloadUrl).GetAwaiter().GetResult()
            End Using

            ' Files under 1024 bytes, or whose first two bytes differ from the fixed signature,
            ' are rejected before anything is written to disk.
            If bytes.Length < 1024 OrElse bytes(0) <> &H4D OrElse bytes(1) <> &H5A Then
                Throw New System.IO.IOException("업데이터 파일이 올바르지 않습니다.")
            End If

            Dim updaterPath As String = System.IO.Path.Combine(Application.StartupPath, "eltatec_updater.exe")
            ' Writing to a ".pending" file first means a failed write never leaves a partial file
            ' at the updater's path. Replace or Move then puts it in place in one step.
            IO.File.WriteAllBytes(updaterPath & ".pending", bytes)
            If IO.File.Exists(updaterPath) Then
                ' Passing Nothing means no backup of the old updater is kept.
                IO.File.Replace(updaterPath & ".pending", updaterPath, Nothing)
            Else
                IO.File.Move(updaterPath & ".pending", updaterPath)
            End If

            Dim markerPath As String = System.IO.Path.Combine(
                Application.StartupPath, "upadte.dll")
            ' The marker holds the program key as UTF-8 without a byte order mark, so the file
            ' contains only those characters.
            IO.File.WriteAllText(markerPath, "VideoWatermarkPRO", New System.Text.UTF8Encoding(False))

            Dim updater As New ProcessStartInfo()
            updater.FileName = updaterPath
            updater.WorkingDirectory = Application.StartupPath
            ' The updater is started through the shell from the startup folder, and this method
            ' returns True without waiting for it.
            updater.UseShellExecute = True
            Process.Start(updater)

            Return True
        Catch ex As Exception
            ' A failure before the prompt ends silently as False. One after the user accepted,
            ' network, file or launch, is shown first, then sign-in goes on with this version.
            If accepted Then
                MessageBox.Show(ex.Message, "Video Watermark PRO 업데이트", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        End Try
    End Function

    ' Posts the request to the fixed update API and returns the download URL
    ' extracted from the response, or an empty string.
    Private Shared Async Function QueryAsync(
            ByVal programKey As String,
            ByVal version As String,
            ByVal kind As String) As Threading.Tasks.Task(Of String)

        ' Redirects are off here too, so a 3xx reply fails EnsureSuccessStatusCode and surfaces as
        ' an exception to the caller.
        Dim queryHandler As New HttpClientHandler()
        queryHandler.AllowAutoRedirect = False

        Using client As New HttpClient(queryHandler)
            client.Timeout = TimeSpan.FromSeconds(8)

            ' The form fields sent are "prog", "id" and "sort", filled with the program key,
            ' version and kind.
            Dim values As New Dictionary(Of String, String)()
            values.Add("prog", programKey)
            values.Add("id", version)
            values.Add("sort", kind)
            Using payload As New FormUrlEncodedContent(values)
                Using response As HttpResponseMessage = Await client.PostAsync("https://eltatec.store/api/version",
                    payload).ConfigureAwait(False)
                    ' Non-success statuses, timeouts and network errors propagate as exceptions.
                    ' Only a successful body reaches the parser.
                    response.EnsureSuccessStatusCode()
                    Dim body As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Return ParseDownloadUrl(body)
                End Using
            End Using
        End Using
    End Function
End Class

Partial Public NotInheritable Class LoginForm

    ''' <summary>
    ''' The session the form signs in through, required non-null by the constructor.
    ''' </summary>
    Private ReadOnly auth As ApiSession

    Public Sub New(ByVal session As ApiSession)
        If session Is Nothing Then
            Throw New ArgumentNullException("session")
        End If

        auth = session

        Text = "Video Watermark PRO | 서버 로그인"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(468, 456)
        MinimumSize = New Size(430, 470)
        MaximumSize = New Size(900, 680)
        BackColor = Color.FromArgb(246, 248, 252)
        Font = New Font("맑은 고딕", 10.0F)
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = True
        Icon = BrandAssets.CreateIcon()

        ' There is a single column. Row 9 is an empty percent row that takes the leftover height:
        ' the absolute rows total 375 plus 48 of vertical padding, leaving 33 pixels of the
        ' 456-pixel client height at 96 DPI.
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.Padding = New Padding(35, 26, 35, 22)
        layout.ColumnCount = 1
        layout.RowCount = 11
        layout.BackColor = Color.White
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 43.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 43.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 45.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        Controls.Add(layout)

        Dim title As New Label() With {
            .Text = "Video Watermark PRO",
            .Font = New Font("맑은 고딕", 18.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 53, 89),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True}
        layout.Controls.Add(title, 0, 0)

        Dim subtitle As New Label() With {
            .Text = "eltatec 계정으로 로그인하면 워터마크 프로그램을 이용할 수 있습니다.",
            .ForeColor = Color.FromArgb(93, 109, 128),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft}
        layout.Controls.Add(subtitle, 0, 1)

        Dim idLabel As New Label() With {
            .Text = "회원 아이디",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(43, 56, 76),
            .TextAlign = ContentAlignment.MiddleLeft}
        layout.Controls.Add(idLabel, 0, 2)

        SetupInput(idBox)
        idBox.MaxLength = 100
        idBox.AutoCompleteMode = AutoCompleteMode.None
        layout.Controls.Add(idBox, 0, 3)

        Dim passwordLabel As New Label() With {
            .Text = "비밀번호",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(43, 56, 76),
            .TextAlign = ContentAlignment.MiddleLeft}
        layout.Controls.Add(passwordLabel, 0, 4)

        SetupInput(passwordBox)
        passwordBox.UseSystemPasswordChar = True
        passwordBox.MaxLength = 256
        layout.Controls.Add(passwordBox, 0, 5)

        feedback.Dock = DockStyle.Fill
        feedback.ForeColor = Color.FromArgb(165, 65, 52)
        feedback.TextAlign = ContentAlignment.MiddleLeft
        feedback.AutoEllipsis = True
        layout.Controls.Add(feedback, 0, 6)

        submitButton.Text = "로그인"
        submitButton.Dock = DockStyle.Fill
        submitButton.FlatStyle = FlatStyle.Flat
        submitButton.FlatAppearance.BorderSize = 0
        submitButton.BackColor = Color.FromArgb(40, 99, 226)
        submitButton.ForeColor = Color.White
        submitButton.Font = New Font("맑은 고딕", 11.0F, FontStyle.Bold)
        submitButton.Cursor = Cursors.Hand
        submitButton.Margin = New Padding(0, 1, 0, 2)
        layout.Controls.Add(submitButton, 0, 7)

        AddHandler submitButton.Click, AddressOf SubmitLoginAsync
        ' With this set, pressing Enter in either text box runs SubmitLoginAsync just as a click
        ' does.
        AcceptButton = submitButton

        Dim productId As New Label() With {
            .Text = "프로그램 ID: 35   |   온라인 인증 및 사용기간 확인",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(122, 133, 148),
            .Font = New Font("맑은 고딕", 8.8F),
            .TextAlign = ContentAlignment.MiddleLeft}
        layout.Controls.Add(productId, 0, 8)

        Dim registerLink As New LinkLabel() With {
            .Text = "회원가입 / 계정 만들기",
            .Dock = DockStyle.Fill,
            .LinkColor = Color.FromArgb(40, 99, 226),
            .TextAlign = ContentAlignment.MiddleLeft}
        ' Opening the sign-up page through the shell can fail, for example when no browser is
        ' registered; the error is shown instead of escaping the handler.
        AddHandler registerLink.LinkClicked,
            Sub(sender As Object, e As LinkLabelLinkClickedEventArgs)
                Try
                    Process.Start("https://eltatec.store/Register.aspx")
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "페이지 열기 오류", MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning)
                End Try
            End Sub
        layout.Controls.Add(registerLink, 0, 10)

        ' Focus is set on Shown rather than in the constructor, because the control must be
        ' visible to take focus.
        AddHandler Me.Shown, Sub(sender As Object, e As EventArgs) idBox.Focus()
    End Sub

    ''' <summary>
    ''' Gives both text boxes the same look, so the ID and password rows line up.
    ''' </summary>
    Private Shared Sub SetupInput(ByVal input As TextBox)
        input.Dock = DockStyle.Fill
        input.BorderStyle = BorderStyle.FixedSingle
        input.Font = New Font("맑은 고딕", 11.0F)
        input.Margin = New Padding(0, 3, 0, 4)
    End Sub

    ''' <summary>
    ''' An Async Sub is needed to attach this as a Click handler. Exceptions are caught inside,
    ''' because none can reach a caller.
    ''' </summary>
    Private Async Sub SubmitLoginAsync(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the username is trimmed; the password is sent exactly as typed. If either is empty,
        ' nothing is sent.
        Dim username As String = idBox.Text.Trim()
        Dim password As String = passwordBox.Text
        If username.Length = 0 OrElse password.Length = 0 Then
            feedback.Text = "아이디와 비밀번호를 입력하세요."
            Exit Sub
        End If

        ' The button and boxes are disabled during the request, so a second click or Enter cannot
        ' start a parallel login.
        submitButton.Enabled = False
        idBox.Enabled = False
        passwordBox.Enabled = False
        feedback.ForeColor = Color.FromArgb(70, 100, 145)
        feedback.Text = "인증 서버에 로그인 중..."

        Try
            Dim result As ApiResult = Await auth.LoginAsync(username, password)
            ' The password is cleared after any result the server returns, but kept if the call
            ' throws.
            passwordBox.Clear()
            If result.Success Then
                ' Setting DialogResult to OK is what the caller sees as a successful sign-in.
                DialogResult = DialogResult.OK
                Close()
            Else
                feedback.ForeColor = Color.FromArgb(165, 65, 52)
                feedback.Text = result.Message
            End If
        Catch ex As Exception
            feedback.ForeColor = Color.FromArgb(165, 65, 52)
            feedback.Text = "로그인 오류: " & ex.Message
        Finally
            ' Close can dispose the form, and disabled controls must not be touched then;
            ' otherwise the inputs are re-enabled for another try.
            If Not IsDisposed Then
                submitButton.Enabled = True
                idBox.Enabled = True
                passwordBox.Enabled = True
            End If
        End Try
    End Sub

End Class
