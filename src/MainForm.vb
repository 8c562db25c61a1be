' Builds and runs the main window of a batch video watermarking tool. A sidebar switches among six
' stacked pages (file list, watermark settings, output and encoding, frame preview, log, guide),
' and InitializeInterface creates all of them in code during construction. The form requires an
' already authenticated ApiSession, which heartbeatTimer revalidates on each tick; any failure
' sets authorizationInvalid, cancels work and closes the form once nothing is running. FFmpeg is
' located or installed after the form is shown, and both encoding and preview await that same
' preparation before reading settings through CollectOptions. Encoding reads the options once,
' then processes each listed VideoItem in turn on the thread pool, while the running flag and
' SetRunning keep the inputs locked.
Imports System.ComponentModel
Imports System.Threading

Partial Public NotInheritable Class MainForm

    ''' <summary>
    ''' Bound to fileTable as its data source; its ListChanged event drives UpdateFileSummary, so
    ''' every add, remove or clear refreshes the counters and the empty-list hint.
    ''' </summary>
    Private ReadOnly files As New BindingList(Of VideoItem)
    ''' <summary>
    ''' Pages in the order AddPage was called; ShowPage indexes this list and navButtons in
    ''' parallel, so both must hold the six entries in the same order.
    ''' </summary>
    Private ReadOnly pagePanels As New List(Of Control)()
    ''' <summary>
    ''' Sidebar buttons for the six pages only; the feedback button is kept out of this list because
    ''' it opens a dialog rather than a page.
    ''' </summary>
    Private ReadOnly navButtons As New List(Of SidebarButton)()
    ''' <summary>
    ''' Set only after an ffmpeg executable with an ffprobe beside it is found or installed;
    ''' SetRunning requires it before enabling the start button, and PrepareFfmpegAsync returns
    ''' early on it.
    ''' </summary>
    Private ffmpegReady As Boolean = False
    ''' <summary>
    ''' The pending or last finished preparation; PrepareFfmpegAsync hands the same unfinished task
    ''' to every caller, so concurrent clicks wait on one install instead of starting several.
    ''' </summary>
    Private toolPrepareTask As Task(Of Boolean)
    ''' <summary>
    ''' Non-null only while an installer download is awaited; FormClosingRequested cancels it, and
    ''' the installer's Finally disposes and clears it.
    ''' </summary>
    Private installCancel As CancellationTokenSource

    Private ReadOnly auth As ApiSession
    ''' <summary>
    ''' Prevents HeartbeatTick from starting a second validation while one await is still pending.
    ''' </summary>
    Private heartbeatInProgress As Boolean = False
    ''' <summary>
    ''' Once true it is never reset: it blocks further heartbeats, encoding starts and FFmpeg
    ''' preparation, and any later SetRunning call keeps the inputs disabled.
    ''' </summary>
    Private authorizationInvalid As Boolean = False
    ''' <summary>
    ''' Mirrors the last SetRunning call; drag-drop, preview, starting, install progress and closing
    ''' all check it.
    ''' </summary>
    Private running As Boolean = False
    ''' <summary>
    ''' Created per batch in StartClicked and disposed and set to Nothing in its Finally, so the
    ''' cancel button and the close handler test for Nothing before cancelling.
    ''' </summary>
    Private cancelSource As CancellationTokenSource

    ''' <summary>
    ''' Local palette used by ConfigureButton and the file table styling; the rest of the layout
    ''' uses Theme colors.
    ''' </summary>
    Private ReadOnly ink As Color = Color.FromArgb(27, 41, 62)
    Private ReadOnly muted As Color = Color.FromArgb(99, 111, 130)
    Private ReadOnly blue As Color = Color.FromArgb(40, 99, 226)
    Private ReadOnly lightBg As Color = Color.FromArgb(246, 248, 252)

    ''' <summary>
    ''' Rejects a null or unauthenticated session up front, so later reads of auth can assume a
    ''' logged-in account. The controls, license text and button states are all set up before the
    ''' heartbeat, Shown and FormClosing handlers are attached. The heartbeat timer is only wired
    ''' here and is started by MainShown.
    ''' </summary>
    Public Sub New(session As ApiSession)
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        If Not session.IsAuthenticated Then Throw New InvalidOperationException("서버 로그인이 필요합니다.")
        auth = session
        Text = "Video Watermark PRO v" & GetType(MainForm).Assembly.GetName().Version.ToString(3) & "  |  동영상 워터마크"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1370, 875)
        MinimumSize = New Size(1140, 725)
        Font = New Font("맑은 고딕", 9.5F, FontStyle.Regular)
        BackColor = lightBg
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        DoubleBuffered = True
        Icon = BrandAssets.CreateIcon()
        InitializeInterface()
        UpdateLicenseStatus()
        ' Runs before FFmpeg is ready, so the start button stays disabled until preparation sets
        ' ffmpegReady and calls SetRunning again.
        SetRunning(False)
        AddHandler heartbeatTimer.Tick, AddressOf HeartbeatTick

        AddHandler Shown, AddressOf MainShown

        ' The default output folder is a subfolder of the user's Videos folder, falling back to
        ' the Documents folder when the Videos path comes back blank.
        Dim videos = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
        If String.IsNullOrWhiteSpace(videos) Then videos = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        outputFolder.Text = System.IO.Path.Combine(videos, "VideoWatermarkPRO")
        AppendLog("프로그램 시작. FFmpeg 설치 여부를 자동 확인합니다.")
        AppendLog("피사체 추적은 저해상도 프레임 차분에 의한 움직임 추정입니다. 객체 인식 AI가 아닙니다.")
        AddHandler FormClosing, AddressOf FormClosingRequested
    End Sub

    ''' <summary>
    ''' Lays out three rows: a fixed 126-pixel strip of counter cards, an auto-sized button bar, and
    ''' the file table filling the rest. The table and the empty-list hint share one host panel. The
    ''' hint sits in front of the table, so it hides the table whenever UpdateFileSummary makes it
    ''' visible for an empty list.
    ''' </summary>
    Private Sub BuildFilePage()
        Dim page As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 126.0!))
        page.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        AddPage(page)

        Dim metrics As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
        ' Three equal columns, each one third wide, one per counter card.
        For c = 0 To 2 : metrics.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0! / 3)) : Next
        metrics.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        ' The counter labels passed here are the same fields that UpdateFileSummary writes to.
        AddMetricCard(metrics, 0, "등록된 영상", countAll, "대기 및 처리 항목", Theme.Blue)
        AddMetricCard(metrics, 1, "인코딩 완료", countDone, "정상 처리한 항목", Theme.Teal)
        AddMetricCard(metrics, 2, "처리 오류", countError, "확인이 필요한 항목", Theme.Red)
        page.Controls.Add(metrics, 0, 0)

        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .AutoSize = True, .Padding = New Padding(1, 14, 0, 16)}
        ConfigureButton(btnAdd, "동영상 추가", True, 140, UiGlyph.Plus)
        ConfigureButton(btnRemove, "선택 제거", False, 118, UiGlyph.Minus)
        ConfigureButton(btnClear, "목록 비우기", False, 126, UiGlyph.Trash)
        ConfigureButton(btnPreview, "선택 미리보기", False, 146, UiGlyph.Eye)
        ConfigureButton(btnHistory, "유출 ID 조회", False, 143, UiGlyph.IdCard)
        ' Uniform height and right/bottom margins let the button bar wrap evenly when the window
        ' narrows.
        For Each b In {btnAdd, btnRemove, btnClear, btnPreview, btnHistory}
            b.Margin = New Padding(0, 0, 8, 5)
            b.Height = 43
            actions.Controls.Add(b)
        Next
        page.Controls.Add(actions, 0, 1)

        Dim card As New ModernCard With {.Dock = DockStyle.Fill, .Padding = New Padding(13, 15, 13, 12)}
        card.Controls.Add(New Label With {.Text = "원본 영상 목록", .Dock = DockStyle.Top, .Height = 32, .ForeColor = Theme.Ink, .Font = New Font("맑은 고딕", 10.7F, FontStyle.Bold)})
        Dim tableHost As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.Paper, .Padding = New Padding(0, 4, 0, 0)}
        ConfigureFileTable()
        fileTable.Dock = DockStyle.Fill
        tableHost.Controls.Add(fileTable)

        emptyFileHint.Dock = DockStyle.Fill
        emptyFileHint.Text = "여기에 동영상을 끌어놓으세요" & Environment.NewLine & Environment.NewLine & "또는 위의 '동영상 추가' 버튼을 눌러 파일을 선택하세요."
        emptyFileHint.ForeColor = Theme.Muted
        emptyFileHint.Font = New Font("맑은 고딕", 11.0F)
        emptyFileHint.TextAlign = ContentAlignment.MiddleCenter
        emptyFileHint.BackColor = Color.FromArgb(250, 252, 255)
        tableHost.Controls.Add(emptyFileHint)
        ' Both children are Fill-docked; bringing the hint to the front makes it cover the table
        ' whenever it is visible.
        emptyFileHint.BringToFront()

        card.Controls.Add(tableHost)
        ' The title label was added first and docked Top; bringing the Fill host to the front
        ' makes it docked last, so it takes only the space below the title.
        tableHost.BringToFront()
        page.Controls.Add(card, 0, 2)
    End Sub

    ''' <summary>
    ''' Builds one counter card and places counter, a label owned by the form, in its middle row,
    ''' resetting its text to 0 until UpdateFileSummary runs. The outer margin drops the gutter on
    ''' the grid's outer edges: column 0 gets 0 left and 6 right, column 1 gets 6 on both sides, and
    ''' column 2 gets 6 left and 0 right.
    ''' </summary>
    Private Sub AddMetricCard(owner As TableLayoutPanel, col As Integer, headline As String, counter As Label, helper As String, accent As Color)
        Dim card As New ModernCard With {.Dock = DockStyle.Fill, .Padding = New Padding(18, 10, 14, 10), .Margin = New Padding(If(col = 0, 0, 6), 0, If(col = 2, 0, 6), 7)}
        Dim stripe As New Panel With {.Dock = DockStyle.Left, .Width = 4, .BackColor = accent}
        card.Controls.Add(stripe)
        Dim lay As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(14, 1, 1, 0)}
        lay.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        lay.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        lay.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        lay.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        lay.Controls.Add(New Label With {.Text = headline, .AutoSize = True, .ForeColor = Theme.Muted, .Dock = DockStyle.Fill, .Font = New Font("맑은 고딕", 8.7F, FontStyle.Bold)}, 0, 0)
        counter.Font = New Font("Segoe UI", 19.0F, FontStyle.Bold)
        counter.ForeColor = Theme.Ink
        counter.Dock = DockStyle.Fill
        counter.Text = "0"
        counter.AutoSize = True
        lay.Controls.Add(counter, 0, 1)
        lay.Controls.Add(New Label With {.Text = helper, .AutoSize = True, .ForeColor = Theme.Muted, .Dock = DockStyle.Fill, .Font = New Font("맑은 고딕", 8.0F)}, 0, 2)
        card.Controls.Add(lay)
        ' Brought to the front so the Fill layout is docked after the Left stripe and fills the
        ' width the 4-pixel stripe leaves.
        lay.BringToFront()
        owner.Controls.Add(card, col, 0)
    End Sub

    ''' <summary>
    ''' Splits the page 53/47 into a scrollable settings column and a live demo column; the demo is
    ''' refreshed once at the end so it shows the defaults that AddWatermarkFields has just set.
    ''' </summary>
    Private Sub BuildWatermarkPage()
        Dim page As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 53.0!))
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 47.0!))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        AddPage(page)

        Dim left As New ModernCard With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 9, 0), .Padding = New Padding(19, 16, 19, 15)}
        page.Controls.Add(left, 0, 0)
        Dim leftTitle As New Label With {.Text = "워터마크 보호 설정", .Dock = DockStyle.Top, .Height = 43, .Font = New Font("맑은 고딕", 12.0F, FontStyle.Bold), .ForeColor = Theme.Ink}
        Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = Theme.Paper, .Padding = New Padding(0, 2, 8, 8)}
        ' The Fill flow is added before the Top title, so the title is docked first and the flow
        ' fills what remains below it.
        left.Controls.Add(flow)
        left.Controls.Add(leftTitle)
        AddWatermarkFields(flow)
        ' Must follow AddWatermarkFields, because the width pass only touches children already in
        ' the flow; later width changes are handled by the SizeChanged hook it installs.
        SizeFlowChildren(flow)

        Dim right As New ModernCard With {.Dock = DockStyle.Fill, .Margin = New Padding(9, 0, 0, 0), .Padding = New Padding(18, 17, 18, 17)}
        page.Controls.Add(right, 1, 0)
        Dim stack As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        stack.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 79.0!))
        stack.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        ' Fixed heights for the caption and footnote rows; the demo in the middle row takes all
        ' remaining height.
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 97.0!))
        stack.Controls.Add(New Label With {.Text = "라이브 워터마크 시안" & Environment.NewLine & "문구·밀도·효과가 실시간 반영됩니다.", .Dock = DockStyle.Fill, .Font = New Font("맑은 고딕", 10.0F, FontStyle.Bold), .ForeColor = Theme.Ink}, 0, 0)
        demo.Dock = DockStyle.Fill
        demo.Margin = New Padding(1, 1, 1, 8)
        stack.Controls.Add(demo, 0, 1)
        stack.Controls.Add(New Label With {.Text = "보호 모드는 영상의 복원 난이도에 영향을 줍니다." & Environment.NewLine & "※ 시안은 설명용입니다. 실제 프레임은 '영상 미리보기'에서 확인하세요.", .Dock = DockStyle.Fill, .ForeColor = Theme.Muted, .Font = New Font("맑은 고딕", 8.5F), .Padding = New Padding(1, 13, 0, 0)}, 0, 2)
        right.Controls.Add(stack)
        UpdateWatermarkDemo()
    End Sub

    ''' <summary>
    ''' Sets each setting's defaults and limits, adds it to the flow, then subscribes the controls
    ''' to SettingsVisualChanged. Item order in modeBox and effectBox matters: CollectOptions casts
    ''' SelectedIndex directly to WatermarkMode and WatermarkEffect, so reordering the items changes
    ''' which mode or effect is applied.
    ''' </summary>
    Private Sub AddWatermarkFields(flow As FlowLayoutPanel)
        watermarkText.Text = "© SAMPLE VIDEO"
        watermarkText.MaxLength = 100
        AddFlowField(flow, "워터마크 문구", watermarkText)

        modeBox.DropDownStyle = ComboBoxStyle.DropDownList
        modeBox.Items.AddRange(New Object() {"기본형 (basic)", "분산형 (distributed)", "강력형 (strong)"})
        ' Index 1, the second item, is the default protection mode.
        modeBox.SelectedIndex = 1
        AddFlowField(flow, "보호 모드", modeBox)

        effectBox.DropDownStyle = ComboBoxStyle.DropDownList
        effectBox.Items.AddRange(New Object() {"고정 (기본)", "움직임 (전체 워터마크 이동)", "물결 (글자별 파도 애니메이션)"})
        effectBox.SelectedIndex = 0
        AddFlowField(flow, "워터마크 애니메이션 효과", effectBox)

        ' Density runs from 25 to 250 in steps of 25, so the spinner's arrows move through values
        ' such as 100, 125 and 150.
        densityPercentBox.Minimum = 25
        densityPercentBox.Maximum = 250
        densityPercentBox.Increment = 25
        densityPercentBox.Value = 100
        AddFlowField(flow, "워터마크 밀도 (%)  ·  100 기본 / 200 촘촘", densityPercentBox)

        ' Opacity is a whole percentage from 1 to 100, passed unchanged as the demo's Strength and
        ' as the options' OpacityPercent.
        opacityPercentBox.Minimum = 1
        opacityPercentBox.Maximum = 100
        opacityPercentBox.Value = 21
        AddFlowField(flow, "워터마크 불투명도 (%)", opacityPercentBox)

        chkTracking.Text = "움직임 추적"
        chkTracking.Subtitle = "프레임 차분 기반 위치 추정 · 객체 인식 AI 아님"
        chkTracking.Checked = True
        chkTracking.Height = 62
        chkTracking.AutoSize = False
        flow.Controls.Add(chkTracking)
        chkForensic.Text = "영상별 유출 식별 ID"
        chkForensic.Subtitle = "출력 영상에 배포본별 식별 코드를 남깁니다."
        chkForensic.Checked = True
        chkForensic.Height = 62
        chkForensic.AutoSize = False
        flow.Controls.Add(chkForensic)

        chkHiddenSignal.Text = "숨은 식별 신호"
        chkHiddenSignal.Subtitle = "눈에 잘 띄지 않는 미세 신호 · 검사 키는 PC에 보관"
        chkHiddenSignal.Checked = True
        chkHiddenSignal.Height = 62
        chkHiddenSignal.AutoSize = False
        flow.Controls.Add(chkHiddenSignal)

        recipient.MaxLength = 120
        AddFlowField(flow, "배포 대상 (선택)", recipient)

        ' TextChanged catches typing in the text box; the value and selection events below cover
        ' changes that may not raise TextChanged. One edit can raise both, which only repaints the
        ' demo twice.
        For Each c In {CType(watermarkText, Control), modeBox, effectBox, densityPercentBox, opacityPercentBox, chkTracking, chkForensic, chkHiddenSignal}
            AddHandler c.TextChanged, AddressOf SettingsVisualChanged
        Next
        AddHandler modeBox.SelectedIndexChanged, AddressOf SettingsVisualChanged
        AddHandler effectBox.SelectedIndexChanged, AddressOf SettingsVisualChanged
        AddHandler densityPercentBox.ValueChanged, AddressOf SettingsVisualChanged
        AddHandler opacityPercentBox.ValueChanged, AddressOf SettingsVisualChanged
        AddHandler chkTracking.CheckedChanged, AddressOf SettingsVisualChanged
        AddHandler chkForensic.CheckedChanged, AddressOf SettingsVisualChanged
    End Sub

    ''' <summary>
    ''' The left card holds encoding options in a seven-row table; the right card shows FFmpeg
    ''' status. Each table is docked Top and auto-sized inside a Fill AutoScroll panel, so it keeps
    ''' its natural height and scrolls when the window is shorter. The status, progress and detail
    ''' controls placed here are the ones that InstallFfmpegCoreAsync and
    ''' UpdateFfmpegInstallProgress write.
    ''' </summary>
    Private Sub BuildOutputPage()
        Dim page As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0!))
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0!))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        AddPage(page)

        Dim left As New ModernCard With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 9, 0), .Padding = New Padding(20, 18, 20, 14)}
        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 7}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0!))
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 84.0!))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
        body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        body.Controls.Add(New Label With {.Text = "인코딩 옵션", .Dock = DockStyle.Fill, .ForeColor = Theme.Ink, .Font = New Font("맑은 고딕", 12.0F, FontStyle.Bold)}, 0, 0)
        Dim outputGroup As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        outputGroup.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        outputGroup.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        outputGroup.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        outputGroup.Controls.Add(New Label With {.Text = "결과 영상 저장 폴더", .Dock = DockStyle.Fill, .Font = New Font("맑은 고딕", 9.2F, FontStyle.Bold), .ForeColor = Theme.Ink}, 0, 0)
        Dim pathRow As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        pathRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        pathRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 106.0!))
        pathRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        outputFolder.Dock = DockStyle.Fill : outputFolder.Font = New Font("맑은 고딕", 9.7F) : outputFolder.Margin = New Padding(0, 2, 7, 12)
        ConfigureButton(btnOutput, "폴더 선택", False, 99, UiGlyph.Folder)
        btnOutput.Dock = DockStyle.Fill : btnOutput.Margin = New Padding(0, 0, 0, 9)
        pathRow.Controls.Add(outputFolder, 0, 0) : pathRow.Controls.Add(btnOutput, 1, 0)
        outputGroup.Controls.Add(pathRow, 0, 1)
        body.Controls.Add(outputGroup, 0, 1)
        ' CRF is limited to 16–32 with a default of 21; for H.264, a lower value means higher
        ' quality and a larger file.
        quality.Minimum = 16 : quality.Maximum = 32 : quality.Value = 21
        AddOutputField(body, 2, "영상 품질 (CRF, 값이 낮을수록 화질이 높음)", quality)
        fpsBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' The items are digit strings because CollectOptions parses the selected text with the
        ' invariant culture into MotionSamplesPerSecond; default index 1 means 2 samples per
        ' second.
        fpsBox.Items.AddRange(New Object() {"1", "2", "4"})
        fpsBox.SelectedIndex = 1
        AddOutputField(body, 3, "움직임 분석 빈도 (초당 프레임)", fpsBox)
        presetBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' H.264 preset names, passed through as text to WatermarkOptions.Preset; selecting by
        ' value makes medium the default regardless of its position in the list.
        presetBox.Items.AddRange(New Object() {"ultrafast", "veryfast", "fast", "medium", "slow"})
        presetBox.SelectedItem = "medium"
        AddOutputField(body, 4, "H.264 인코딩 속도", presetBox)
        chkOpenOutputFolder.Text = "완료 후 저장 폴더 열기" : chkOpenOutputFolder.Checked = True
        chkOpenOutputFolder.AutoSize = False : chkOpenOutputFolder.Dock = DockStyle.Fill
        chkOpenOutputFolder.Font = New Font("맑은 고딕", 9.2F, FontStyle.Bold)
        chkOpenOutputFolder.ForeColor = Theme.Ink : chkOpenOutputFolder.Padding = New Padding(3, 9, 0, 0)
        body.Controls.Add(chkOpenOutputFolder, 0, 5)
        body.Controls.Add(New Label With {.Text = "출력 형식  MP4 (H.264 + AAC)" & Environment.NewLine & "일괄 변환 중에는 설정이 고정되어 적용됩니다.", .Dock = DockStyle.Fill, .AutoSize = True, .ForeColor = Theme.Muted, .Font = New Font("맑은 고딕", 9.0F), .Padding = New Padding(1, 10, 0, 0)}, 0, 6)
        Dim outputScroll As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        outputScroll.Controls.Add(body)
        left.Controls.Add(outputScroll)
        page.Controls.Add(left, 0, 0)

        Dim right As New ModernCard With {.Dock = DockStyle.Fill, .Margin = New Padding(9, 0, 0, 0), .Padding = New Padding(20, 19, 20, 20)}
        Dim ffmpegBody As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 8}
        ffmpegBody.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 75.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 69.0!))
        ffmpegBody.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ffmpegBody.Controls.Add(New Label With {.Text = "FFmpeg 자동 관리", .Dock = DockStyle.Fill, .ForeColor = Theme.Ink, .Font = New Font("맑은 고딕", 12.0F, FontStyle.Bold)}, 0, 0)
        ffmpegBody.Controls.Add(New Label With {.Text = "직접 설치하거나 경로를 지정하지 않아도 됩니다.", .Dock = DockStyle.Fill, .ForeColor = Theme.Muted, .Font = New Font("맑은 고딕", 9.0F)}, 0, 1)
        ' Initial text, shown until InstallFfmpegCoreAsync overwrites it after the form is shown.
        ffmpegStatus.Dock = DockStyle.Fill : ffmpegStatus.Text = "●  설치 확인 중" : ffmpegStatus.ForeColor = Theme.Blue
        ffmpegStatus.Font = New Font("맑은 고딕", 10.0F, FontStyle.Bold) : ffmpegStatus.AutoEllipsis = True
        ffmpegBody.Controls.Add(ffmpegStatus, 0, 2)
        ffmpegProgress.Dock = DockStyle.Fill : ffmpegProgress.Margin = New Padding(0, 8, 0, 9)
        ffmpegBody.Controls.Add(ffmpegProgress, 0, 3)
        ffmpegDetail.Dock = DockStyle.Fill : ffmpegDetail.Font = New Font("맑은 고딕", 9.0F)
        ffmpegDetail.ForeColor = Theme.Muted : ffmpegDetail.AutoEllipsis = True
        ffmpegBody.Controls.Add(ffmpegDetail, 0, 4)
        ConfigureButton(btnRetryInstall, "자동 설치 다시 시도", False, 170, UiGlyph.Download)
        btnRetryInstall.Dock = DockStyle.Fill : btnRetryInstall.Margin = New Padding(0, 0, 0, 6)
        ffmpegBody.Controls.Add(btnRetryInstall, 0, 5)
        ffmpegBody.Controls.Add(New Label With {.Text = "설치 위치: 사용자 AppData" & Environment.NewLine & "다운로드 시 공개 SHA-256 값을 검증합니다.", .Dock = DockStyle.Fill, .ForeColor = Theme.Muted, .Font = New Font("맑은 고딕", 8.3F)}, 0, 6)
        Dim ffmpegScroll As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        ffmpegScroll.Controls.Add(ffmpegBody) : right.Controls.Add(ffmpegScroll)
        page.Controls.Add(right, 1, 0)
    End Sub

    ''' <summary>
    ''' A 65-pixel button strip sits above a card holding the zoomed preview image and a hint line;
    ''' PreviewClicked fills both.
    ''' </summary>
    Private Sub BuildPreviewPage()
        Dim page As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 65.0!))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        AddPage(page)

        Dim preview As New Panel With {.Dock = DockStyle.Fill}
        ConfigureButton(btnPreviewRefresh, "선택 영상 미리보기", True, 180, UiGlyph.Eye)
        ' Positioned absolutely inside a plain Panel rather than docked, so the button keeps its
        ' configured width.
        btnPreviewRefresh.Location = New Point(0, 6) : btnPreviewRefresh.Height = 44
        preview.Controls.Add(btnPreviewRefresh)
        page.Controls.Add(preview, 0, 0)

        Dim card As New ModernCard With {.Dock = DockStyle.Fill, .Padding = New Padding(14, 14, 14, 14)}
        videoPreview.Dock = DockStyle.Fill : videoPreview.BackColor = Color.FromArgb(24, 35, 51)
        videoPreview.SizeMode = PictureBoxSizeMode.Zoom
        previewHint.Text = "목록에서 영상을 선택한 다음 '선택 영상 미리보기'를 누르세요."
        previewHint.Dock = DockStyle.Bottom : previewHint.Height = 54
        previewHint.ForeColor = Theme.Muted : previewHint.TextAlign = ContentAlignment.MiddleCenter
        previewHint.Font = New Font("맑은 고딕", 9.0F)
        ' The Fill picture is added before the Bottom hint, so the hint is docked first along the
        ' bottom edge and the picture takes the rest.
        card.Controls.Add(videoPreview) : card.Controls.Add(previewHint)
        page.Controls.Add(card, 0, 1)
    End Sub

    ''' <summary>
    ''' Read-only, non-wrapping multiline text box that AppendLog writes to.
    ''' </summary>
    Private Sub BuildLogPage()
        Dim card As New ModernCard With {.Dock = DockStyle.Fill, .Padding = New Padding(14, 14, 14, 14)}
        AddPage(card)
        logBox.Dock = DockStyle.Fill : logBox.Multiline = True : logBox.ReadOnly = True
        logBox.ScrollBars = ScrollBars.Both : logBox.WordWrap = False : logBox.BorderStyle = BorderStyle.None
        logBox.BackColor = Color.FromArgb(25, 35, 53) : logBox.ForeColor = Color.FromArgb(222, 232, 245)
        logBox.Font = New Font("Consolas", 9.5F)
        card.Controls.Add(logBox)
    End Sub

    Private Sub BuildGuidePage()
        ' The guide page receives ShowPage and OpenFeedback as callbacks, so its content can
        ' switch pages or open the feedback dialog.
        AddPage(UsageGuide.CreatePage(AddressOf ShowPage, AddressOf OpenFeedback))
    End Sub

    ''' <summary>
    ''' Passes the session and the current page title to a modal feedback dialog, which is disposed
    ''' after it closes.
    ''' </summary>
    Private Sub OpenFeedback()
        Using dlg As New FeedbackForm(auth, pageHeader.Text)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Every page starts hidden and Fill-docked in the shared host; ShowPage later makes exactly
    ''' one visible. A page's index is its position in the order of calls in InitializeInterface.
    ''' </summary>
    Private Sub AddPage(page As Control)
        page.Visible = False
        page.Dock = DockStyle.Fill
        pagePanels.Add(page)
        pagesHost.Controls.Add(page)
    End Sub

    ''' <summary>
    ''' Ignores out-of-range indexes. The title and subtitle arrays are indexed by page, so they
    ''' must match the build order: 0 file list, 1 watermark, 2 output, 3 preview, 4 log, 5 guide.
    ''' The demo animation is enabled only while page 1 is shown.
    ''' </summary>
    Private Sub ShowPage(index As Integer)
        If index < 0 OrElse index >= pagePanels.Count Then Return
        Dim titles() As String = {"영상 작업 관리", "워터마크 보호 설정", "출력 및 인코딩", "영상 미리보기", "처리 로그", "사용 가이드"}
        Dim subtitles() As String = {
            "워터마크를 적용할 영상을 추가하고 한 번에 인코딩합니다.",
            "화면 전체에 표시되는 워터마크의 방식과 강도를 설정합니다.",
            "저장 위치와 화질을 조절합니다. FFmpeg는 자동으로 준비됩니다.",
            "실제 영상 프레임에 합성된 워터마크를 확인합니다.",
            "처리 과정과 오류 메시지를 시간순으로 확인합니다.",
            "첫 출력부터 배포본 검사까지 · 언제든 F1 키로 열 수 있습니다."
        }
        For i = 0 To pagePanels.Count - 1
            ' Toggles page visibility and the sidebar highlight together; navButtons(i) relies on
            ' there being at least as many buttons as pages.
            pagePanels(i).Visible = (i = index)
            navButtons(i).IsActive = (i = index)
        Next
        pagePanels(index).BringToFront()
        pageHeader.Text = titles(index)
        pageSubheader.Text = subtitles(index)
        demo.EnableAnimation(index = 1)
    End Sub

    ''' <summary>
    ''' Wraps a caption and its control in a two-row auto-sizing table and appends it to the flow.
    ''' SizeFlowChildren later fixes the width of this wrapper, and the Top-docked control stretches
    ''' to match it.
    ''' </summary>
    Private Sub AddFlowField(flow As FlowLayoutPanel, labelText As String, ctrl As Control)
        Dim field As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(0, 2, 0, 5)}
        field.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        field.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        field.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        field.Controls.Add(New Label With {.Text = labelText, .ForeColor = Theme.Ink, .Font = New Font("맑은 고딕", 9.2F, FontStyle.Bold), .AutoSize = True, .Margin = New Padding(3, 3, 3, 8), .Dock = DockStyle.Fill}, 0, 0)
        ctrl.Dock = DockStyle.Top : ctrl.Font = New Font("맑은 고딕", 10.0F) : ctrl.Margin = New Padding(1, 0, 1, 13)
        ' Only text boxes get a flat single border; combo boxes and spinners keep their default
        ' frame.
        If TypeOf ctrl Is TextBox Then DirectCast(ctrl, TextBox).BorderStyle = BorderStyle.FixedSingle
        field.Controls.Add(ctrl, 0, 1)
        flow.Controls.Add(field)
    End Sub

    ''' <summary>
    ''' Pins every flow child to one width computed from the flow's client area, and recomputes it
    ''' on each resize. The width leaves room for the padding, a vertical scrollbar and 6 more
    ''' pixels, so a vertical scrollbar appearing does not force horizontal scrolling. For a
    ''' 600-pixel client area with 8 pixels of horizontal padding and a 17-pixel scrollbar: 600 − 8
    ''' − 17 − 6 = 569. The floor of 140 keeps fields usable when the flow is very narrow.
    ''' </summary>
    Private Sub SizeFlowChildren(flow As FlowLayoutPanel)
        Dim resize = Sub()
                         Dim w As Integer = Math.Max(140, flow.ClientSize.Width - flow.Padding.Horizontal - SystemInformation.VerticalScrollBarWidth - 6)
                         For Each c As Control In flow.Controls
                             ' Equal minimum and maximum widths fix the width of auto-sizing
                             ' children, while a height of 0 leaves their height unconstrained.
                             c.MinimumSize = New Size(w, 0) : c.MaximumSize = New Size(w, 0)
                             If c.Width <> w Then c.Width = w
                         Next
                     End Sub
        AddHandler flow.SizeChanged, Sub() resize.Invoke()
        resize.Invoke()
    End Sub

    ''' <summary>
    ''' Same caption-over-control grouping as AddFlowField, but placed into a fixed row of the
    ''' output table and given a larger bottom margin.
    ''' </summary>
    Private Sub AddOutputField(body As TableLayoutPanel, rowIndex As Integer, caption As String, ctrl As Control)
        Dim grp As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0, 0, 0, 3)}
        grp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        grp.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : grp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grp.Controls.Add(New Label With {.Text = caption, .Font = New Font("맑은 고딕", 9.1F, FontStyle.Bold), .ForeColor = Theme.Ink, .AutoSize = True, .Margin = New Padding(3, 3, 3, 8), .Dock = DockStyle.Fill}, 0, 0)
        ctrl.Dock = DockStyle.Top : ctrl.Font = New Font("맑은 고딕", 10.0F) : ctrl.Margin = New Padding(1, 0, 1, 20)
        grp.Controls.Add(ctrl, 0, 1) : body.Controls.Add(grp, 0, rowIndex)
    End Sub

    ''' <summary>
    ''' Shared handler for every watermark setting event.
    ''' </summary>
    Private Sub SettingsVisualChanged(sender As Object, e As EventArgs)
        UpdateWatermarkDemo()
    End Sub

    ''' <summary>
    ''' Copies the current settings into the demo control and repaints it. Math.Max turns the -1
    ''' SelectedIndex that a list reports while nothing is selected into 0, so the demo falls back
    ''' to the first mode and effect. The hidden-signal box and the recipient are not read here.
    ''' </summary>
    Private Sub UpdateWatermarkDemo()
        demo.WatermarkCaption = watermarkText.Text
        demo.Strength = Decimal.ToInt32(opacityPercentBox.Value)
        demo.ProtectionMode = Math.Max(0, modeBox.SelectedIndex)
        demo.VisualEffect = CType(Math.Max(0, effectBox.SelectedIndex), WatermarkEffect)
        demo.Density = Decimal.ToInt32(densityPercentBox.Value)
        demo.MovingSubject = chkTracking.Checked
        demo.ForensicTag = chkForensic.Checked
        demo.RefreshPreview()
    End Sub

    ''' <summary>
    ''' Recounts from the whole list on every change rather than tracking deltas. Its arguments are
    ''' ignored, which lets InitializeInterface call it with Nothing. Status is compared against the
    ''' exact strings StartClicked assigns for done and error, so stopped items count in neither
    ''' card.
    ''' </summary>
    Private Sub UpdateFileSummary(sender As Object, e As ListChangedEventArgs)
        countAll.Text = files.Count.ToString()
        countDone.Text = files.Where(Function(item) item.Status = "완료").Count().ToString()
        countError.Text = files.Where(Function(item) item.Status = "오류").Count().ToString()
        emptyFileHint.Visible = (files.Count = 0)
    End Sub

    ''' <summary>
    ''' Starts the browser at the current folder only when that folder exists; cancelling the dialog
    ''' leaves the text unchanged.
    ''' </summary>
    Private Sub OutputFolderClicked(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog With {.Description = "워터마크 영상 저장 폴더"}
            If IO.Directory.Exists(outputFolder.Text) Then dlg.SelectedPath = outputFolder.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then outputFolder.Text = dlg.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Finds ffprobe for the history dialog: next to the configured ffmpeg when that path names an
    ''' existing file, otherwise by searching for ffprobe.exe. Surrounding spaces and quotes are
    ''' trimmed, so a pasted quoted path still matches.
    ''' </summary>
    Private Sub OpenHistory(sender As Object, e As EventArgs)
        Dim configured = ffmpegPath.Text.Trim().Trim(""""c)
        Dim probe As String
        If IO.File.Exists(configured) Then probe = FfmpegTools.FindFfprobe(configured) Else probe = FfmpegTools.FindExecutable("ffprobe.exe", "")
        Using dlg As New HistoryForm(probe)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Binds the grid to files with four explicit columns mapped by property name, so a renamed
    ''' VideoItem property would leave its column empty. The read-only, full-row multi-selection
    ''' feeds RemoveSelected, while the current row drives preview.
    ''' </summary>
    Private Sub ConfigureFileTable()
        fileTable.AutoGenerateColumns = False : fileTable.ReadOnly = True : fileTable.AllowUserToAddRows = False
        fileTable.AllowUserToDeleteRows = False : fileTable.AllowUserToResizeRows = False : fileTable.RowHeadersVisible = False
        fileTable.RowTemplate.Height = 41 : fileTable.ColumnHeadersHeight = 43
        fileTable.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        fileTable.SelectionMode = DataGridViewSelectionMode.FullRowSelect : fileTable.MultiSelect = True
        fileTable.BackgroundColor = Color.White : fileTable.GridColor = Color.FromArgb(231, 237, 244)
        fileTable.BorderStyle = BorderStyle.None : fileTable.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        fileTable.EnableHeadersVisualStyles = False
        fileTable.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(237, 243, 251)
        fileTable.ColumnHeadersDefaultCellStyle.ForeColor = ink
        fileTable.ColumnHeadersDefaultCellStyle.Font = New Font("맑은 고딕", 9.0F, FontStyle.Bold)
        fileTable.DefaultCellStyle.SelectionBackColor = Color.FromArgb(222, 235, 255)
        fileTable.DefaultCellStyle.SelectionForeColor = ink
        fileTable.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 251, 255)

        fileTable.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "파일명", .DataPropertyName = "FileName", .MinimumWidth = 180, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .FillWeight = 60.0!})
        fileTable.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "크기", .DataPropertyName = "SizeText", .Width = 100, .MinimumWidth = 85})
        fileTable.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "상태", .DataPropertyName = "Status", .Width = 100, .MinimumWidth = 85})
        fileTable.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "배포 식별 ID", .DataPropertyName = "ExportId", .Width = 168, .MinimumWidth = 125})
        fileTable.DataSource = files : AddHandler fileTable.CellFormatting, AddressOf FormatFileStatus

        ' Double-clicking a data row starts a preview of the current row; header double-clicks
        ' report row -1 and are ignored.
        AddHandler fileTable.CellDoubleClick, Sub(s, e)
                                                  If e.RowIndex >= 0 Then
                                                      PreviewClicked(Nothing, EventArgs.Empty)
                                                  End If
                                              End Sub
    End Sub

    ''' <summary>
    ''' Colors only the Status column: done in teal, error or stopped in red, processing in blue,
    ''' and any other value keeps the default color. The column is found by DataPropertyName rather
    ''' than by position.
    ''' </summary>
    Private Sub FormatFileStatus(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.ColumnIndex < 0 OrElse e.RowIndex < 0 OrElse fileTable.Columns(e.ColumnIndex).DataPropertyName <> "Status" Then Return
        Dim status = Convert.ToString(e.Value)
        If status = "완료" Then
            e.CellStyle.ForeColor = Theme.Teal
        ElseIf status = "오류" OrElse status = "중단" Then
            e.CellStyle.ForeColor = Theme.Red
        ElseIf status = "처리 중" Then
            e.CellStyle.ForeColor = Theme.Blue
        End If
    End Sub

    ''' <summary>
    ''' Gives every button the same look: primary buttons are filled blue with no border, others are
    ''' light with a 1-pixel border. The Primary flag and the glyph are applied only to ModernButton
    ''' instances; a plain Button ignores the glyph.
    ''' </summary>
    Private Sub ConfigureButton(button As Button, value As String, primary As Boolean, Optional width As Integer = 100, Optional glyph As UiGlyph = UiGlyph.None)
        button.Text = value : button.Width = width : button.Height = 38 : button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = If(primary, 0, 1)
        button.FlatAppearance.BorderColor = Color.FromArgb(214, 224, 235)
        button.BackColor = If(primary, blue, Color.FromArgb(244, 247, 252))
        button.ForeColor = If(primary, Color.White, ink)
        button.Font = New Font("맑은 고딕", 9.0F, FontStyle.Bold)
        button.Cursor = Cursors.Hand : button.UseVisualStyleBackColor = False
        If TypeOf button Is ModernButton Then
            Dim modern = CType(button, ModernButton)
            modern.Primary = primary : modern.GlyphKind = glyph
        End If
    End Sub

    Private Sub DragFilesEnter(sender As Object, e As DragEventArgs)
        ' Accepts only file drops and only while no batch runs, so the cursor shows no-drop during
        ' encoding.
        If Not running AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy Else e.Effect = DragDropEffects.None
    End Sub
    Private Sub DragFilesDrop(sender As Object, e As DragEventArgs)
        ' Checks running again at drop time, and accepts only a string array of paths.
        If Not running AndAlso TypeOf e.Data.GetData(DataFormats.FileDrop) Is String() Then AddPaths(CType(e.Data.GetData(DataFormats.FileDrop), String()))
    End Sub
    Private Sub ChooseFiles()
        ' The filter lists common video container extensions, with an all-files fallback for
        ' anything else.
        Using dlg As New OpenFileDialog With {.Title = "워터마크 적용할 동영상 선택", .Multiselect = True, .Filter = "동영상|*.mp4;*.mov;*.mkv;*.avi;*.m4v;*.webm;*.wmv;*.ts|모든 파일|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then AddPaths(dlg.FileNames)
        End Using
    End Sub
    ''' <summary>
    ''' Adds each existing file once, matching full paths case-insensitively against what is already
    ''' listed and against earlier paths in the same batch. Paths that are not files, including
    ''' dropped folders, are skipped silently. For example, dropping a.mp4 twice plus a folder adds
    ''' one item and logs a count of 1; nothing is logged when nothing new was added.
    ''' </summary>
    Private Sub AddPaths(paths As IEnumerable(Of String))
        Dim existing As New HashSet(Of String)(files.Select(Function(v) v.FilePath), StringComparer.OrdinalIgnoreCase)
        Dim added As Integer = 0
        For Each path In paths
            If IO.File.Exists(path) Then
                Dim full = IO.Path.GetFullPath(path)
                If existing.Add(full) Then files.Add(New VideoItem(full)) : added += 1
            End If
        Next
        If added > 0 Then AppendLog(added.ToString() & "개 동영상이 목록에 추가되었습니다.")
    End Sub
    Private Sub RemoveSelected()
        ' Takes a snapshot with ToArray, because removing a bound item changes SelectedRows while
        ' it is being enumerated.
        For Each row In fileTable.SelectedRows.Cast(Of DataGridViewRow)().ToArray()
            Dim item = TryCast(row.DataBoundItem, VideoItem)
            If item IsNot Nothing Then files.Remove(item)
        Next
    End Sub
    Private Function SelectedItem() As VideoItem
        ' Uses the current row, not the multi-selection, so with several rows selected only the
        ' focused one is previewed.
        Return If(fileTable.CurrentRow Is Nothing, Nothing, TryCast(fileTable.CurrentRow.DataBoundItem, VideoItem))
    End Function
    ''' <summary>
    ''' Reads and checks every setting, throwing with a user-facing message on the first problem;
    ''' callers show ex.Message in a dialog. FFmpeg comes from ffmpegPath when that is set,
    ''' otherwise from a search, and an ffprobe must be found for it. Paths are made absolute here,
    ''' resolving any relative folder text against the process's current directory; exceptions from
    ''' GetFullPath or Integer.Parse reach callers the same way.
    ''' </summary>
    Private Function CollectOptions() As WatermarkOptions
        Dim ffmpeg = ffmpegPath.Text.Trim().Trim(""""c)
        If String.IsNullOrEmpty(ffmpeg) Then ffmpeg = FfmpegTools.FindExecutable("ffmpeg.exe", "")
        If String.IsNullOrEmpty(ffmpeg) OrElse Not IO.File.Exists(ffmpeg) Then Throw New IO.FileNotFoundException("FFmpeg 준비에 실패했습니다. 출력 및 인코딩에서 자동 설치를 다시 시도하세요.")
        Dim ffprobe = FfmpegTools.FindFfprobe(ffmpeg)
        If String.IsNullOrEmpty(ffprobe) Then Throw New IO.FileNotFoundException("영상 분석 도구 준비에 실패했습니다. FFmpeg 자동 설치를 다시 시도하세요.")
        If String.IsNullOrWhiteSpace(outputFolder.Text) Then Throw New ArgumentException("출력 폴더를 지정하세요.")
        If String.IsNullOrWhiteSpace(watermarkText.Text) Then Throw New ArgumentException("워터마크 문구를 입력하세요.")

        ' Mode and Effect cast SelectedIndex directly, so item order must match enum order. Text
        ' and recipient are trimmed, and quotes are stripped from the output folder before
        ' GetFullPath.
        Return New WatermarkOptions With {
            .Text = watermarkText.Text.Trim(),
            .Mode = CType(modeBox.SelectedIndex, WatermarkMode),
            .OpacityPercent = Decimal.ToInt32(opacityPercentBox.Value),
            .Effect = CType(effectBox.SelectedIndex, WatermarkEffect),
            .DensityPercent = Decimal.ToInt32(densityPercentBox.Value),
            .TrackMotion = chkTracking.Checked,
            .ForensicId = chkForensic.Checked,
            .HiddenSignal = chkHiddenSignal.Checked,
            .Recipient = recipient.Text.Trim(),
            .Crf = Decimal.ToInt32(quality.Value),
            .Preset = Convert.ToString(presetBox.SelectedItem),
            .MotionSamplesPerSecond = Integer.Parse(Convert.ToString(fpsBox.SelectedItem), Globalization.CultureInfo.InvariantCulture),
            .OutputDirectory = IO.Path.GetFullPath(outputFolder.Text.Trim().Trim(""""c)),
            .FfmpegPath = IO.Path.GetFullPath(ffmpeg),
            .FfprobePath = IO.Path.GetFullPath(ffprobe)
        }
    End Function
    ''' <summary>
    ''' Rebuilt after each successful validation, so the shown expiry follows the server; the MM-dd
    ''' HH:mm format omits the year, and a missing expiration shows a placeholder.
    ''' </summary>
    Private Sub UpdateLicenseStatus()
        Dim expiresText = If(auth.Expiration.HasValue, auth.Expiration.Value.ToString("MM-dd HH:mm"), "정보 없음")
        licenseLabel.Text = "계정  " & auth.LoginId & Environment.NewLine & "프로그램 35" & Environment.NewLine & "만료  " & expiresText
    End Sub
    ''' <summary>
    ''' Runs its body at most once per form, because the flag set first makes later calls return. It
    ''' stops the heartbeat, cancels a running batch and warns the user. The form closes right away
    ''' only when idle; otherwise StartClicked's Finally closes it after the batch unwinds.
    ''' </summary>
    Private Sub HandleAuthenticationFailure(reason As String)
        If authorizationInvalid Then Return
        authorizationInvalid = True
        heartbeatTimer.Stop()
        If running AndAlso cancelSource IsNot Nothing Then cancelSource.Cancel()
        statusLabel.Text = "서버 인증 종료: 인코딩 중단"
        AppendLog("서버 인증 실패: " & reason)
        MessageBox.Show("서버 세션 또는 프로그램 이용권을 확인할 수 없습니다." & Environment.NewLine & reason & Environment.NewLine & Environment.NewLine & "진행 중인 인코딩을 중단하고 프로그램을 종료합니다.", "인증 필요", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        If Not running AndAlso Not IsDisposed Then Close()
    End Sub
    ''' <summary>
    ''' The one place that locks or unlocks the UI. Every input requires both no running batch and a
    ''' valid authorization; start also needs ffmpegReady, and cancel is enabled only while running.
    ''' Callers pass the current running value to re-evaluate enablement without changing state.
    ''' </summary>
    Private Sub SetRunning(isRunning As Boolean)
        running = isRunning
        btnStart.Enabled = Not isRunning AndAlso Not authorizationInvalid AndAlso ffmpegReady
        btnCancel.Enabled = isRunning : btnAdd.Enabled = Not isRunning AndAlso Not authorizationInvalid : btnRemove.Enabled = Not isRunning AndAlso Not authorizationInvalid
        btnClear.Enabled = Not isRunning AndAlso Not authorizationInvalid : btnPreview.Enabled = Not isRunning AndAlso Not authorizationInvalid
        btnOutput.Enabled = Not isRunning AndAlso Not authorizationInvalid : btnHistory.Enabled = Not isRunning AndAlso Not authorizationInvalid
        btnPreviewRefresh.Enabled = Not isRunning AndAlso Not authorizationInvalid
        ' Settings are frozen during a batch, which matches StartClicked reading them only once
        ' through CollectOptions.
        For Each c In {CType(watermarkText, Control), modeBox, opacityPercentBox, effectBox, densityPercentBox, chkTracking, chkForensic, chkHiddenSignal, recipient, outputFolder, quality, fpsBox, presetBox, chkOpenOutputFolder}
            c.Enabled = Not isRunning AndAlso Not authorizationInvalid
        Next
        ' Drops onto the table are refused while running; DragFilesEnter also checks running for
        ' the form and the hint.
        fileTable.AllowDrop = Not isRunning AndAlso Not authorizationInvalid
    End Sub
    ''' <summary>
    ''' Stamps each line with the local time. When the text passes 120,000 characters, only the last
    ''' 80,000 are kept, so a 120,050-character log loses its first 40,050 characters; the cut may
    ''' fall mid-line. Returns without logging once the form is disposed.
    ''' </summary>
    Private Sub AppendLog(message As String)
        If IsDisposed Then Return
        logBox.AppendText("[" & DateTime.Now.ToString("HH:mm:ss") & "] " & message & Environment.NewLine)
        If logBox.TextLength > 120000 Then logBox.Text = logBox.Text.Substring(logBox.TextLength - 80000)
    End Sub
    ''' <summary>
    ''' Refuses to close during a batch: it requests cancellation and tells the user to close again
    ''' once cleanup ends. When idle, it stops and disposes the heartbeat timer, cancels any FFmpeg
    ''' download and disposes the preview image.
    ''' </summary>
    Private Sub FormClosingRequested(sender As Object, e As FormClosingEventArgs)
        If running Then
            If cancelSource IsNot Nothing Then cancelSource.Cancel()
            e.Cancel = True
            MessageBox.Show("진행 중인 인코딩 중단을 요청했습니다. 정리가 완료되면 다시 종료하세요.", "작업 정리", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            heartbeatTimer.Stop()
            If installCancel IsNot Nothing Then installCancel.Cancel()
            heartbeatTimer.Dispose() : If videoPreview.Image IsNot Nothing Then videoPreview.Image.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole window in code: a 240-pixel sidebar and a main column of header, page host
    ''' and footer, then all six pages, then the event wiring. Layout is suspended throughout and
    ''' resumed once at the end. Pages must be built in the same order as their sidebar buttons are
    ''' created, since both are reached through the same index.
    ''' </summary>
    Private Sub InitializeInterface()
        SuspendLayout()
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0), .Padding = New Padding(0)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 240.0!)) : root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        Controls.Add(root)

        Dim nav As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .BackColor = Theme.Sidebar, .Padding = New Padding(15, 18, 15, 17)}
        nav.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        nav.RowStyles.Add(New RowStyle(SizeType.Absolute, 91.0!))
        nav.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0!))
        nav.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        ' The bottom 130 pixels hold the license panel; the menu row takes the rest.
        nav.RowStyles.Add(New RowStyle(SizeType.Absolute, 130.0!))
        root.Controls.Add(nav, 0, 0)

        Dim brand As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.Sidebar}
        Dim brandIcon As New BrandMark With {.Location = New Point(3, 3), .Size = New Size(43, 43)}
        brand.Controls.Add(brandIcon)
        brand.Controls.Add(New Label With {.Text = "WATERMARK", .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .ForeColor = Color.White, .Location = New Point(52, 2), .Size = New Size(137, 25)})
        brand.Controls.Add(New Label With {.Text = "VIDEO PRO  ·  v" & GetType(MainForm).Assembly.GetName().Version.ToString(3), .Font = New Font("맑은 고딕", 8.0F), .ForeColor = Color.FromArgb(163, 181, 210), .Location = New Point(52, 28), .Size = New Size(147, 24)})
        nav.Controls.Add(brand, 0, 0)
        nav.Controls.Add(New Label With {.Text = "WORKSPACE", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(126, 148, 180), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(12, 0, 0, 0)}, 0, 1)

        Dim menu As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 7, .BackColor = Theme.Sidebar}
        menu.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' Six fixed rows for the page buttons; the seventh row, for feedback, is added after the
        ' loop.
        For i = 0 To 5 : menu.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!)) : Next
        Dim menuTitles() As String = {"작업 목록", "워터마크 설정", "출력 및 인코딩", "영상 미리보기", "작업 로그", "사용 가이드"}
        Dim menuIcons() As UiGlyph = {UiGlyph.Files, UiGlyph.Shield, UiGlyph.Settings, UiGlyph.Eye, UiGlyph.Logs, UiGlyph.Files}
        For index = 0 To 5
            ' Copied on each iteration so each click handler captures its own page index rather
            ' than the loop variable.
            Dim pageIndex = index
            Dim navButton As New SidebarButton With {.Dock = DockStyle.Fill, .Text = menuTitles(index), .GlyphKind = menuIcons(index), .Margin = New Padding(0, 2, 0, 3)}
            AddHandler navButton.Click, Sub() ShowPage(pageIndex)
            navButtons.Add(navButton) : menu.Controls.Add(navButton, 0, index)
        Next
        nav.Controls.Add(menu, 0, 2)
        ' Row for the feedback button, which is not added to navButtons and so plays no part in
        ' page switching.
        menu.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!))
        Dim feedbackNav As New SidebarButton With {.Dock = DockStyle.Fill, .Text = "개선 요청", .GlyphKind = UiGlyph.Logs, .Margin = New Padding(0, 2, 0, 3)}
        AddHandler feedbackNav.Click, Sub() OpenFeedback()
        menu.Controls.Add(feedbackNav, 0, 6)

        Dim licenseHost As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = Theme.Sidebar}
        licenseHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        licenseHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0!))
        licenseHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 1.0!))
        licenseHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        Dim divider As New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .BackColor = Color.FromArgb(66, 82, 107)}
        licenseHost.Controls.Add(divider, 0, 1)
        ' Static license-verified text; the live account and expiry come from licenseLabel, which
        ' UpdateLicenseStatus writes.
        licenseHost.Controls.Add(New Label With {.Text = "●  라이선스 인증됨", .ForeColor = Color.FromArgb(132, 228, 198), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(9, 0, 0, 0), .Font = New Font("맑은 고딕", 9.0F, FontStyle.Bold)}, 0, 0)
        licenseLabel.Dock = DockStyle.Fill
        licenseLabel.ForeColor = Color.FromArgb(178, 195, 220)
        licenseLabel.Font = New Font("맑은 고딕", 8.7F)
        licenseLabel.Padding = New Padding(9, 8, 0, 0)
        licenseHost.Controls.Add(licenseLabel, 0, 2)
        nav.Controls.Add(licenseHost, 0, 3)

        Dim main As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = Theme.Canvas, .Margin = New Padding(0)}
        main.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0!))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 103.0!))
        root.Controls.Add(main, 1, 0)

        Dim header As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.Paper, .Padding = New Padding(24, 10, 24, 6)}
        pageHeader.Dock = DockStyle.Top
        pageHeader.Height = 39
        pageHeader.Font = New Font("맑은 고딕", 16.8F, FontStyle.Bold) : pageHeader.ForeColor = Theme.Ink
        pageSubheader.Dock = DockStyle.Fill : pageSubheader.Font = New Font("맑은 고딕", 8.7F)
        pageSubheader.ForeColor = Theme.Muted : pageSubheader.AutoEllipsis = True
        ' The Fill subheader is added before the Top header, so the header is docked first.
        header.Controls.Add(pageSubheader)
        header.Controls.Add(pageHeader)
        main.Controls.Add(header, 0, 0)

        pagesHost.Dock = DockStyle.Fill : pagesHost.BackColor = Theme.Canvas : pagesHost.Padding = New Padding(22, 17, 22, 14)
        main.Controls.Add(pagesHost, 0, 1)

        ' Build order fixes the page indexes used by ShowPage, the F1 key and the sidebar buttons.
        BuildFilePage() : BuildWatermarkPage() : BuildOutputPage() : BuildPreviewPage() : BuildLogPage()
        BuildGuidePage()
        ' KeyPreview lets the form see F1 before the focused control does, so the guide opens from
        ' any page.
        KeyPreview = True
        AddHandler KeyDown, Sub(sender, e)
                                If e.KeyCode = Keys.F1 Then
                                    ShowPage(5)
                                    e.Handled = True
                                End If
                            End Sub

        Dim footer As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.Paper, .Padding = New Padding(22, 14, 22, 12)}
        Dim footerLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2}
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160.0!))
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135.0!))
        footerLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0!))
        footerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        statusLabel.Text = "준비 중" : statusLabel.ForeColor = Theme.Ink : statusLabel.Font = New Font("맑은 고딕", 9.5F, FontStyle.Bold)
        statusLabel.Dock = DockStyle.Fill : statusLabel.TextAlign = ContentAlignment.MiddleLeft : statusLabel.AutoEllipsis = True
        progressBar.Dock = DockStyle.Fill : progressBar.Minimum = 0 : progressBar.Maximum = 100 : progressBar.Value = 0
        progressBar.Margin = New Padding(0, 14, 18, 11)
        ConfigureButton(btnStart, "인코딩 시작", True, 150, UiGlyph.Play)
        ConfigureButton(btnCancel, "작업 중단", False, 125, UiGlyph.StopSquare)
        btnCancel.BackColor = Color.FromArgb(253, 241, 242)
        btnStart.Dock = DockStyle.Fill : btnCancel.Dock = DockStyle.Fill
        btnStart.Margin = New Padding(3, 0, 9, 0) : btnCancel.Margin = New Padding(2, 0, 0, 0)
        footerLayout.Controls.Add(statusLabel, 0, 0) : footerLayout.Controls.Add(progressBar, 0, 1)
        ' Start and cancel each span both footer rows, beside the status text and the progress
        ' bar.
        footerLayout.Controls.Add(btnStart, 1, 0) : footerLayout.SetRowSpan(btnStart, 2)
        footerLayout.Controls.Add(btnCancel, 2, 0) : footerLayout.SetRowSpan(btnCancel, 2)
        footer.Controls.Add(footerLayout)
        main.Controls.Add(footer, 0, 2)

        AddHandler btnStart.Click, AddressOf StartClicked
        ' Cancels and then disables itself, so repeat clicks do nothing more; SetRunning sets it
        ' again when the batch ends. With no batch the token source is Nothing and the click is
        ' ignored.
        AddHandler btnCancel.Click, Sub()
                                        If cancelSource IsNot Nothing Then
                                            cancelSource.Cancel() : btnCancel.Enabled = False : AppendLog("작업 중단을 요청했습니다. FFmpeg 종료 및 임시 파일 정리 중...")
                                        End If
                                    End Sub
        AddHandler btnAdd.Click, Sub() ChooseFiles()
        AddHandler btnRemove.Click, Sub() RemoveSelected()
        ' Clearing raises a single reset ListChanged, which UpdateFileSummary handles like any
        ' other change.
        AddHandler btnClear.Click, Sub() files.Clear()
        AddHandler btnPreview.Click, AddressOf PreviewClicked
        AddHandler btnPreviewRefresh.Click, AddressOf PreviewClicked
        AddHandler btnHistory.Click, AddressOf OpenHistory
        AddHandler btnOutput.Click, AddressOf OutputFolderClicked
        ' Retry goes through PrepareFfmpegAsync, so it joins an install already in progress
        ' instead of starting another.
        AddHandler btnRetryInstall.Click, Async Sub(sender, e)
                                              Await PrepareFfmpegAsync()
                                          End Sub
        AddHandler files.ListChanged, AddressOf UpdateFileSummary
        AddHandler DragEnter, AddressOf DragFilesEnter : AddHandler DragDrop, AddressOf DragFilesDrop
        AddHandler fileTable.DragEnter, AddressOf DragFilesEnter : AddHandler fileTable.DragDrop, AddressOf DragFilesDrop
        AddHandler emptyFileHint.DragEnter, AddressOf DragFilesEnter
        AddHandler emptyFileHint.DragDrop, AddressOf DragFilesDrop
        ' Drops are accepted on the form, the table and the hint, because the hint covers the
        ' table while the list is empty.
        AllowDrop = True : fileTable.AllowDrop = True : emptyFileHint.AllowDrop = True
        ' Shows the file page first and sets the counters and hint before layout resumes.
        ShowPage(0) : UpdateFileSummary(Nothing, Nothing) : ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Starts background work only once the window is visible: the heartbeat unless authorization
    ''' already failed, then FFmpeg preparation. The result of preparation is not needed here, since
    ''' its UI updates happen inside.
    ''' </summary>
    Private Async Sub MainShown(sender As Object, e As EventArgs)
        If Not authorizationInvalid Then heartbeatTimer.Start()
        Await PrepareFfmpegAsync()
    End Sub

    ''' <summary>
    ''' Returns False without doing anything after an authorization failure or disposal, and True
    ''' once FFmpeg is ready. Otherwise it starts InstallFfmpegCoreAsync only when no preparation is
    ''' pending, so a start click during installation awaits the same task. A finished task that
    ''' returned False is replaced, which is what makes a retry possible.
    ''' </summary>
    Private Async Function PrepareFfmpegAsync() As Task(Of Boolean)
        If authorizationInvalid OrElse IsDisposed Then Return False
        If ffmpegReady Then Return True
        If toolPrepareTask Is Nothing OrElse toolPrepareTask.IsCompleted Then toolPrepareTask = InstallFfmpegCoreAsync()
        Return Await toolPrepareTask
    End Function

    ''' <summary>
    ''' First looks for an ffmpeg with an ffprobe beside it and uses it without downloading.
    ''' Otherwise it downloads through FfmpegInstaller with progress reporting and a cancellable
    ''' token, then updates the FFmpeg card and footer for success, cancellation or failure.
    ''' Outcomes that change readiness call SetRunning, so the start button follows ffmpegReady.
    ''' </summary>
    Private Async Function InstallFfmpegCoreAsync() As Task(Of Boolean)
        btnRetryInstall.Enabled = False
        ffmpegStatus.ForeColor = Theme.Blue
        ffmpegStatus.Text = "●  FFmpeg 준비 중..."
        ffmpegDetail.Text = "설치된 도구를 확인하고 있습니다."
        ffmpegProgress.Value = 0

        Dim existing As String = FfmpegTools.FindExecutable("ffmpeg.exe", "")
        ' Both tools must be present; ffmpeg alone is not enough, because CollectOptions also
        ' requires ffprobe.
        If Not String.IsNullOrWhiteSpace(existing) AndAlso Not String.IsNullOrWhiteSpace(FfmpegTools.FindFfprobe(existing)) Then
            ffmpegPath.Text = existing
            ffmpegReady = True
            ffmpegProgress.Value = 100
            ffmpegStatus.ForeColor = Theme.Teal
            ffmpegStatus.Text = "●  FFmpeg 사용 가능"
            ffmpegDetail.Text = "인코딩과 미리보기를 사용할 수 있습니다."
            btnRetryInstall.Enabled = False
            progressBar.Value = 0
            statusLabel.Text = "준비 완료  ·  동영상을 추가하세요."
            ' Passing the current running value leaves the running state unchanged and only
            ' re-evaluates which buttons are enabled.
            SetRunning(running)
            AppendLog("FFmpeg 준비 완료: " & existing)
            Return True
        End If

        installCancel = New CancellationTokenSource()
        ' A Progress created on the UI thread posts its callbacks back to that thread, so
        ' UpdateFfmpegInstallProgress can touch controls directly.
        Dim progress = New Progress(Of FfmpegInstallProgress)(AddressOf UpdateFfmpegInstallProgress)
        Try
            AppendLog("FFmpeg가 없어 Windows Essentials 패키지 자동 다운로드를 시작합니다.")
            Dim installed = Await FfmpegInstaller.EnsureInstalledAsync(progress, installCancel.Token)
            ' The form may have closed, or authorization may have failed, during the download; the
            ' installed path is then not applied.
            If IsDisposed OrElse authorizationInvalid Then Return False
            ffmpegPath.Text = installed
            ffmpegReady = True
            ffmpegStatus.ForeColor = Theme.Teal
            ffmpegStatus.Text = "●  FFmpeg 설치 완료"
            ffmpegProgress.Value = 100
            ffmpegDetail.Text = "자동 설치가 완료됐습니다. 다시 다운로드할 필요가 없습니다."
            statusLabel.Text = "준비 완료  ·  동영상을 추가하세요."
            progressBar.Value = 0
            AppendLog("FFmpeg 자동 설치 성공: " & installed)
            SetRunning(running)
            Return True
        Catch ex As OperationCanceledException
            If Not IsDisposed Then
                ffmpegStatus.ForeColor = Theme.Red
                ffmpegStatus.Text = "●  FFmpeg 설치 취소됨"
                ffmpegDetail.Text = "필요할 때 자동 설치를 재시도할 수 있습니다."
                btnRetryInstall.Enabled = True
                statusLabel.Text = "FFmpeg 설치 취소"
            End If
            Return False
        Catch ex As Exception
            If Not IsDisposed Then
                ffmpegReady = False
                ffmpegProgress.Value = 0
                progressBar.Value = 0
                ffmpegStatus.ForeColor = Theme.Red
                ffmpegStatus.Text = "●  FFmpeg 자동 설치 실패"
                ffmpegDetail.Text = ex.Message
                btnRetryInstall.Enabled = True
                statusLabel.Text = "FFmpeg 준비 실패  ·  출력 및 인코딩에서 다시 시도하세요."
                AppendLog("FFmpeg 설치 실패: " & ex.Message)
                ShowPage(2)
                SetRunning(False)
            End If
            Return False
        Finally
            If installCancel IsNot Nothing Then
                installCancel.Dispose()
                installCancel = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the installer's stage, percent and details on the FFmpeg card. The footer is updated
    ''' only while no batch runs, so it never overwrites encoding progress; the footer bar's range
    ''' is 0–100 as set in InitializeInterface.
    ''' </summary>
    Private Sub UpdateFfmpegInstallProgress(state As FfmpegInstallProgress)
        If IsDisposed Then Return
        ffmpegStatus.Text = "●  " & state.Stage
        ffmpegProgress.Value = state.Percent
        ffmpegDetail.Text = state.Details
        If Not running Then
            statusLabel.Text = state.Stage & "  " & state.Percent.ToString() & "%"
            progressBar.Value = state.Percent
        End If
    End Sub

    ''' <summary>
    ''' Runs one batch: preliminary checks, FFmpeg preparation, a single read of the settings, a
    ''' server revalidation, then processing of a snapshot of the list item by item on the thread
    ''' pool. The same options object is used for every file, which is why SetRunning(True) locks
    ''' the inputs. The Finally always releases the token source and unlocks the UI, and closes the
    ''' form if authorization failed in the meantime.
    ''' </summary>
    Private Async Sub StartClicked(sender As Object, e As EventArgs)
        Dim options As WatermarkOptions
        If running Then Return
        If authorizationInvalid OrElse Not auth.IsAuthenticated Then
            HandleAuthenticationFailure("서버 로그인이 만료되었습니다.")
            Return
        End If
        If files.Count = 0 Then
            MessageBox.Show("먼저 영상 파일을 추가하세요.", "알림", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A failed or cancelled preparation sends the user to the output page, where the retry
        ' button is.
        If Not Await PrepareFfmpegAsync() Then
            ShowPage(2)
            Return
        End If
        Try
            options = CollectOptions()
            ' Creating the folder up front turns a bad path into a settings message before any
            ' server call is made.
            IO.Directory.CreateDirectory(options.OutputDirectory)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "설정 확인", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Disabled by hand during the server check because running is not set yet; a later
        ' SetRunning call restores it.
        btnStart.Enabled = False

        ' A thrown exception is folded into a failed result, so network errors are handled the
        ' same way as a rejection.
        Dim validation As ApiResult
        Try
            validation = Await auth.ValidateAsync()
        Catch ex As Exception
            validation = New ApiResult(False, ex.Message, Nothing)
        End Try
        If Not validation.Success Then
            HandleAuthenticationFailure(validation.Message)
            Return
        End If
        ' The heartbeat can fail during the await above, so the flag is checked again before the
        ' batch starts.
        If authorizationInvalid Then Return
        UpdateLicenseStatus()

        ' Running is set before the token source exists; the cancel button and the close handler
        ' both check for Nothing.
        progressBar.Value = 0 : SetRunning(True) : cancelSource = New CancellationTokenSource()
        Dim total = files.Count : Dim completed = 0 : Dim success = 0 : Dim failed = 0
        Try
            ' Iterates a copy of the list, and checks for cancellation at the start of each item,
            ' which is between files.
            For Each item In files.ToList()
                cancelSource.Token.ThrowIfCancellationRequested()
                item.Status = "처리 중" : fileTable.Refresh() : AppendLog("처리 시작: " & item.FileName)
                Dim lastShownStage = ""
                ' Progress posts its callbacks to the UI thread. Overall percent counts finished
                ' files plus the current file's fraction: with 4 files, 1 done and the current one
                ' at 50%, 100 × 1.5 / 4 = 37.5, which rounds to 38. Clamping keeps the bar within
                ' 0–100.
                Dim progress = New Progress(Of ExportProgress)(Sub(state)
                                                                   If Not IsDisposed Then
                                                                       Dim overall = 100.0 * (completed + state.Percent / 100.0) / total
                                                                       progressBar.Value = Math.Max(0, Math.Min(100, CInt(Math.Round(overall))))
                                                                       statusLabel.Text = "[" & (completed + 1).ToString() & "/" & total.ToString() & "] " & state.Message
                                                                       ' The first word of a message is treated as its
                                                                       ' stage. A line is logged only when the stage
                                                                       ' changes, and messages starting with the
                                                                       ' encoding-in-progress text are never logged, so
                                                                       ' per-tick encoding updates stay out of the log.
                                                                       Dim stage = state.Message.Split(" "c)(0)
                                                                       If stage <> lastShownStage AndAlso Not state.Message.StartsWith("인코딩 중", StringComparison.Ordinal) Then
                                                                           lastShownStage = stage : AppendLog(state.Message)
                                                                       End If
                                                                   End If
                                                               End Sub)
                Try
                    ' Runs the export off the UI thread; the shared token lets the cancel button
                    ' stop the current file.
                    Dim result = Await Task.Run(Function() ExportService.ProcessVideo(item.FilePath, options, cancelSource.Token, progress))
                    ' The export ID is shown only when a forensic ID or hidden signal was
                    ' requested; otherwise a not-used placeholder is displayed.
                    item.ExportId = If(options.ForensicId OrElse options.HiddenSignal, result.ExportId, "(사용 안 함)")
                    item.Status = "완료" : success += 1 : AppendLog("완료: " & result.OutputPath) : AppendLog("SHA-256: " & result.HashSha256)
                Catch ex As OperationCanceledException
                    ' Stopping marks the current file as stopped, leaves later files untouched and
                    ' leaves the loop; the summary below still runs.
                    item.Status = "중단" : AppendLog("사용자 요청으로 작업을 중단했습니다.") : Exit For
                Catch ex As Exception When cancelSource.IsCancellationRequested
                    item.Status = "중단" : AppendLog("사용자 요청으로 작업을 중단했습니다.") : Exit For
                Catch ex As Exception
                    ' Other failures mark only this file as an error, record diagnostics and let
                    ' the loop continue with the next file.
                    item.Status = "오류" : failed += 1 : FeedbackDiagnostics.Record("영상 인코딩", ex) : AppendLog("오류 - " & item.FileName & ": " & ex.Message)
                Finally
                    ' Counted whether the file succeeded, failed or stopped, so the bar shows
                    ' completed over total: 3 of 4 gives 75.
                    completed += 1 : fileTable.Refresh() : progressBar.Value = Math.Max(0, Math.Min(100, CInt(Math.Round(100.0 * completed / total))))
                End Try
            Next
            ' Unfinished is total minus successes and failures: with 5 files, 2 done, 1 error and
            ' a stop on the fourth, 2 are reported as unfinished.
            statusLabel.Text = "처리 종료: 성공 " & success.ToString() & "개 / 실패 " & failed.ToString() & "개 / 미완료 " & (total - success - failed).ToString() & "개"
            AppendLog(statusLabel.Text)
            ' The log page and the optional folder opening happen only if at least one file
            ' succeeded; the folder is not opened after a stop or an authorization failure.
            If success > 0 Then
                ShowPage(4)
                If chkOpenOutputFolder.Checked AndAlso Not cancelSource.IsCancellationRequested AndAlso Not authorizationInvalid Then
                    Try
                        If IO.Directory.Exists(options.OutputDirectory) Then
                            ' Shell-executing a directory path opens it in the system file
                            ' browser.
                            Process.Start(New ProcessStartInfo With {.FileName = options.OutputDirectory, .UseShellExecute = True, .Verb = "open"})
                            AppendLog("완료된 영상 저장 폴더를 열었습니다: " & options.OutputDirectory)
                        End If
                    Catch ex As Exception
                        AppendLog("저장 폴더 자동 열기 실패: " & ex.Message)
                    End Try
                End If
            End If
        Catch ex As OperationCanceledException
            ' Reached only when the check at the top of the loop fires between files, which skips
            ' the summary line.
            statusLabel.Text = "작업 중단됨" : AppendLog("작업을 중단했습니다.")
        Finally
            ' Runs on every exit, including the early Exit For and exceptions.
            cancelSource.Dispose() : cancelSource = Nothing : SetRunning(False)
            ' Completes the close that HandleAuthenticationFailure deferred; running is now False,
            ' so FormClosingRequested lets the close through.
            If authorizationInvalid AndAlso Not IsDisposed Then Close()
        End Try
    End Sub

    ''' <summary>
    ''' Grabs one frame of the current row's video with FFmpeg, draws the watermark on a copy and
    ''' shows the result on the preview page. Both preview buttons are disabled for the duration and
    ''' re-enabled in Finally from the current running and authorization state. The temporary PNG
    ''' gets a GUID name so repeated previews never collide, and it is deleted on every path.
    ''' </summary>
    Private Async Sub PreviewClicked(sender As Object, e As EventArgs)
        If running Then Return
        Dim options As WatermarkOptions
        Dim selected = SelectedItem()
        If selected Is Nothing Then MessageBox.Show("미리보기할 영상을 먼저 선택하세요.", "알림", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' Uses the same preparation gate as encoding; a failure opens the output page.
        If Not Await PrepareFfmpegAsync() Then ShowPage(2) : Return
        Try
            options = CollectOptions()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "설정 확인", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End Try
        btnPreview.Enabled = False : btnPreviewRefresh.Enabled = False
        Dim tempPath = IO.Path.Combine(IO.Path.GetTempPath(), "wm_preview_" & Guid.NewGuid().ToString("N") & ".png")
        Try
            ' The snapshot runs on the thread pool with no cancellation token, so the UI cannot
            ' stop it.
            Await Task.Run(Sub() FfmpegTools.Snapshot(options.FfmpegPath, selected.FilePath, tempPath, CancellationToken.None))
            ' Image.FromFile keeps the file open until the image is disposed, so the frame is
            ' copied into a new bitmap and the file image is released before the temp file is
            ' deleted.
            Using baseImage As Image = Image.FromFile(tempPath)
                Dim bmp As New Bitmap(baseImage.Width, baseImage.Height)
                Try
                    Using g = Graphics.FromImage(bmp)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(baseImage, 0, 0, baseImage.Width, baseImage.Height)
                        WatermarkRenderer.DrawPreview(g, bmp.Width, bmp.Height, options)
                    End Using
                    ' The new bitmap is installed before the old one is disposed, so the picture
                    ' box never references a disposed image.
                    Dim old = videoPreview.Image : videoPreview.Image = bmp : If old IsNot Nothing Then old.Dispose()
                Catch
                    bmp.Dispose()
                    Throw
                End Try
            End Using
            previewHint.Text = "원본 프레임에 효과(약 1.5초 시점)를 적용한 이미지입니다. 위치 추적은 최종 인코딩 시 계산됩니다."
            ShowPage(3)
        Catch ex As Exception
            MessageBox.Show("미리보기 오류: " & ex.Message, "미리보기", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' A failed deletion is ignored, since the preview itself is already shown.
            Try
                If IO.File.Exists(tempPath) Then IO.File.Delete(tempPath)
            Catch ex As IO.IOException
            End Try
            ' Guarded because the form may have closed during the awaits.
            If Not IsDisposed Then btnPreview.Enabled = Not running AndAlso Not authorizationInvalid : btnPreviewRefresh.Enabled = btnPreview.Enabled
        End Try
    End Sub

    ''' <summary>
    ''' Revalidates the session on each timer tick. The timer is stopped during the request and the
    ''' in-progress flag blocks re-entry, so validations never overlap. The timer restarts
    ''' afterwards unless authorization failed or the form is gone. A rejected result and a thrown
    ''' exception both end the session through HandleAuthenticationFailure, while success refreshes
    ''' the license text.
    ''' </summary>
    Private Async Sub HeartbeatTick(sender As Object, e As EventArgs)
        If heartbeatInProgress OrElse authorizationInvalid OrElse IsDisposed Then Return
        heartbeatInProgress = True : heartbeatTimer.Stop()
        Try
            Dim result = Await auth.ValidateAsync()
            If IsDisposed Then Return
            If Not result.Success Then HandleAuthenticationFailure(result.Message) Else UpdateLicenseStatus()
        Catch ex As Exception
            If Not IsDisposed Then HandleAuthenticationFailure(ex.Message)
        Finally
            heartbeatInProgress = False
            If Not authorizationInvalid AndAlso Not IsDisposed Then heartbeatTimer.Start()
        End Try
    End Sub
End Class
