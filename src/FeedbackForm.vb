''' <summary>
''' A feedback dialog collects a category, an optional subject and contact, a required message and a
''' diagnostics opt-in, then submits them through an authenticated session. SendClicked builds a
''' draft, locks the inputs, awaits the session's submit call and shows the outcome in the status
''' label. Three flags coordinate this. `sending` blocks re-entry and closing while a request runs,
''' `completed` keeps the inputs locked after success, and `closeAfterSend` defers a close request
''' until the request finishes.
''' </summary>
Public NotInheritable Class FeedbackForm
    Inherits Form

    Private ReadOnly auth As ApiSession
    Private ReadOnly screenName As String
    ''' <summary>
    ''' DropDownList prevents free text, so once index 0 is selected in the constructor,
    ''' SelectedItem is always one of the five added categories.
    ''' </summary>
    Private ReadOnly categoryBox As ComboBox = New ComboBox() With {.Name = "categoryBox", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly subjectBox As TextBox = New TextBox() With {.Name = "subjectBox", .MaxLength = 200}
    Private ReadOnly contactBox As TextBox = New TextBox() With {.Name = "contactBox", .MaxLength = 200}
    Private ReadOnly messageBox As TextBox = New TextBox() With {.Name = "messageBox", .MaxLength = 10000, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}
    Private ReadOnly diagnosticsBox As CheckBox = New CheckBox() With {.Name = "diagnosticsBox", .Text = "최근 오류 종류·환경 정보 포함 (영상·파일 경로 제외)", .AutoSize = True}
    Private ReadOnly statusLabel As Label = New Label() With {.Name = "statusLabel", .Dock = DockStyle.Fill, .AutoSize = True}
    Private ReadOnly sendButton As Button = New Button() With {.Name = "sendButton", .Text = "개선요청 접수", .AutoSize = True, .MinimumSize = New Size(128, 40)}
    Private ReadOnly closeButton As Button = New Button() With {.Text = "닫기", .AutoSize = True, .MinimumSize = New Size(88, 40)}
    ''' <summary>
    ''' Shared between SendClicked and the FormClosing handler. `sending` is true only while the
    ''' submit call is awaited.
    ''' </summary>
    Private sending As Boolean
    Private completed As Boolean
    Private closeAfterSend As Boolean

    Public Sub New(session As ApiSession, Optional currentScreen As String = "영상 작업 관리")
        ' Construction fails up front, so callers must confirm the session is authenticated before
        ' opening the dialog.
        If session Is Nothing OrElse Not session.IsAuthenticated Then Throw New InvalidOperationException("서버 로그인이 필요합니다.")
        auth = session
        screenName = currentScreen
        Text = "Video Watermark PRO · 개선 요청"
        StartPosition = FormStartPosition.CenterParent
        Icon = BrandAssets.CreateIcon()
        ClientSize = New Size(700, 610)
        MinimumSize = New Size(580, 550)
        Font = New Font("맑은 고딕", 9.5F)
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(242, 245, 250)
        categoryBox.Items.AddRange(New Object() {"기능 개선", "사용 불편", "오류 제보", "외부연동", "기타"})
        categoryBox.SelectedIndex = 0

        ' Row 0 holds the notice, and rows 1–8 hold four caption/field pairs. Row 9 holds the
        ' diagnostics checkbox, and row 10 holds the status and buttons.
        Dim root As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(22), .ColumnCount = 1, .RowCount = 11}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' These eight fixed heights cover rows 0–7, ending with the message caption. Row 8, the
        ' message box, then takes all remaining height through the 100 percent style.
        For Each height As Integer In {56, 24, 36, 24, 36, 24, 36, 24}
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Next
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.Controls.Add(New Label() With {.Text = "로그인 계정으로 eltatec에 접수됩니다." & Environment.NewLine & "비밀번호나 API 키는 입력하지 마세요. 영상은 첨부되지 않습니다.", .Dock = DockStyle.Fill}, 0, 0)
        AddField(root, 1, "분류", categoryBox)
        AddField(root, 3, "제목 (선택)", subjectBox)
        AddField(root, 5, "회신 연락처 (선택)", contactBox)
        AddField(root, 7, "내용 * (진단 정보 포함 최대 10,000자)", messageBox)
        root.Controls.Add(diagnosticsBox, 0, 9)
        diagnosticsBox.Margin = New Padding(3, 10, 3, 10)

        Dim actions As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0)}
        actions.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        actions.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        actions.Controls.Add(statusLabel, 0, 0)
        ' RightToLeft places the first-added closeButton at the right edge, with sendButton to its
        ' left.
        Dim buttons As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        sendButton.BackColor = Color.FromArgb(62, 79, 214)
        sendButton.ForeColor = Color.White
        sendButton.FlatStyle = FlatStyle.Flat
        buttons.Controls.Add(closeButton)
        buttons.Controls.Add(sendButton)
        actions.Controls.Add(buttons, 0, 1)
        root.Controls.Add(actions, 0, 10)
        Controls.Add(root)

        AddHandler sendButton.Click, AddressOf SendClicked
        AddHandler closeButton.Click, Sub(sender, e) Close()
        ' While a request is in flight, closing is cancelled and remembered. SendClicked's Finally
        ' block then closes the form once the result is known.
        AddHandler FormClosing, Sub(sender, e)
                                    If sending Then
                                        e.Cancel = True
                                        closeAfterSend = True
                                        statusLabel.Text = "접수 결과를 확인한 뒤 닫습니다..."
                                    End If
                                End Sub
    End Sub

    ''' <summary>
    ''' Exposes the in-flight state so an owner can tell whether a submission is still running.
    ''' </summary>
    Public ReadOnly Property IsSending As Boolean
        Get
            Return sending
        End Get
    End Property

    ''' <summary>
    ''' The caption goes in `row` and the field in `row + 1`, so callers pass odd rows 1, 3, 5 and 7
    ''' to fill rows 1–8 without overlap.
    ''' </summary>
    Private Shared Sub AddField(root As TableLayoutPanel, row As Integer, caption As String, field As Control)
        root.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill}, 0, row)
        field.Dock = DockStyle.Fill
        root.Controls.Add(field, 0, row + 1)
    End Sub

    Private Sub SetInputs(enabled As Boolean)
        ' closeButton is deliberately left out so the user can still ask to close during a send.
        For Each control As Control In New Control() {categoryBox, subjectBox, contactBox, messageBox, diagnosticsBox, sendButton}
            control.Enabled = enabled
        Next
    End Sub

    Private Async Sub SendClicked(sender As Object, e As EventArgs)
        ' Ignores repeated clicks during a send and any resubmission after a successful one.
        If sending OrElse completed Then Return
        If String.IsNullOrWhiteSpace(messageBox.Text) Then
            statusLabel.Text = "개선 요청 내용을 입력하세요."
            messageBox.Focus()
            Return
        End If
        ' Control values are captured before the inputs are disabled, and the screen name comes
        ' from the constructor.
        Dim draft As FeedbackDraft = New FeedbackDraft() With {.Category = CStr(categoryBox.SelectedItem), .Subject = subjectBox.Text, .Contact = contactBox.Text, .Message = messageBox.Text, .IncludeDiagnostics = diagnosticsBox.Checked, .ScreenName = screenName}
        sending = True
        SetInputs(False)
        statusLabel.Text = "전송 중..."
        UseWaitCursor = True
        Try
            Dim result As FeedbackResult = Await auth.SubmitFeedbackAsync(draft)
            completed = True
            ' The id is appended only when positive. For example, an id of 42 adds the number,
            ' while 0 leaves just the completion text.
            statusLabel.Text = "접수 완료" & If(result.FeedbackId > 0, " · 접수번호 " & result.FeedbackId, "")
            closeButton.Text = "확인"
        Catch ex As Exception
            statusLabel.Text = ex.Message
            ' After a failure, any pending close is dropped, so the error stays visible instead of
            ' the form vanishing.
            closeAfterSend = False
        Finally
            sending = False
            UseWaitCursor = False
            ' Inputs are re-enabled only after a failure. After success they, including
            ' sendButton, stay disabled.
            SetInputs(Not completed)
            ' Close runs after `sending` has been reset, so the FormClosing handler no longer
            ' cancels it.
            If closeAfterSend Then Close()
        End Try
    End Sub
End Class
