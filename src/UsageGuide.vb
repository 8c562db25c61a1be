''' <summary>
''' Supplies the built-in usage guide as eight titled text sections and builds the control that
''' shows them. Titles and Bodies are parallel arrays read by the same index. CreatePage wires a
''' drop-down of titles to a read-only rich text box that shows the chosen section under a bold
''' heading. A button beside the drop-down hands navigation back to the caller through two
''' callbacks: the feedback callback for the last section, and a page index taken from a fixed table
''' for the others.
''' </summary>
Friend NotInheritable Class UsageGuide
    ''' <summary>
    ''' Order matters: each title's position must match its body in Bodies and the index checks in
    ''' CreatePage's button handler.
    ''' </summary>
    Public Shared ReadOnly Titles As String() = {"1. 처음 시작 · 영상 출력", "2. 워터마크 설정", "3. 출력 화질과 저장 위치", "4. 미리보기 확인", "5. 배포 기록과 숨은 신호 검사", "6. 오류 해결과 업데이트", "7. 도용 방지의 목적과 한계", "8. 개선 요청 보내기"}
    ''' <summary>
    ''' Holds eight entries, one per title in the same order; sections are split into paragraphs
    ''' with blank CRLF lines.
    ''' </summary>
    Public Shared ReadOnly Bodies As String() = {
"① ZIP의 압축을 모두 풀고 VideoWatermarkPRO.exe를 실행하세요. eltatec 계정으로 로그인하면 이용기간을 확인합니다. 첫 로그인부터 무료 테스트 시간이 시작됩니다." & vbCrLf & vbCrLf &
"② ‘작업 목록 → 동영상 추가’에서 파일을 선택하거나 목록에 끌어놓으세요. 여러 파일을 한 번에 추가할 수 있습니다. ‘선택 제거’와 ‘목록 비우기’는 작업 목록에서만 제외하며 원본 파일을 삭제하지 않습니다." & vbCrLf & vbCrLf &
"③ ‘워터마크 설정’에서 문구와 보호 모드, 효과를 선택하세요. 처음에는 분산형 · 밀도 100% · 불투명도 21%로 짧게 출력해 보세요. 숨은 식별 신호는 기본으로 켜져 있습니다." & vbCrLf & vbCrLf &
"④ ‘출력 및 인코딩’에서 저장 폴더를 선택하세요. FFmpeg가 자동 준비된 뒤 ‘인코딩 시작’을 누르면 목록 순서대로 처리합니다. 작업 중에는 설정 변경이 잠깁니다." & vbCrLf & vbCrLf &
"⑤ 완료된 MP4를 재생해 글자 표시와 영상·소리를 확인하세요. 원본 파일은 덮어쓰지 않습니다. 숨은 신호를 사용했다면 검사 키를 별도 백업한 뒤 출력 영상만 배포하세요.",
"문구: 영상에 표시할 글자를 입력합니다. 배포 대상 이름은 선택 항목이며 배포 기록을 찾을 때 사용합니다." & vbCrLf & vbCrLf &
"보호 모드: 기본형은 모서리에, 분산형은 화면 전역에 반복 표시합니다. 강력형은 중앙의 큰 문구를 추가합니다." & vbCrLf & vbCrLf &
"효과: 고정은 글자를 고정하고, 움직임은 워터마크 전체를 이동합니다. 물결은 글자별로 상하 움직임을 줍니다. 글자 크기·회전이 변하는 실험 효과는 포함하지 않습니다." & vbCrLf & vbCrLf &
"밀도: 25~250%. 높일수록 문구가 촘촘해집니다. 기본형의 단일 표시는 밀도 영향을 받지 않습니다. 불투명도: 1~100%. 높일수록 더 선명하게 보입니다. 가독성과 원본 시청 품질을 함께 확인하세요." & vbCrLf & vbCrLf &
"움직임 추적: 프레임의 변화를 분석해 표시 위치를 추정합니다. 사람·사물을 인식하는 AI는 아닙니다." & vbCrLf & vbCrLf &
"영상별 유출 식별 ID: 배포본별 코드를 남깁니다. 분산형·강력형의 문구 또는 추적 표시 안에 ID가 보입니다. 기본형에서 움직임 추적을 끄면 ID는 파일 메타데이터에만 기록됩니다. 숨은 식별 신호는 미세한 밝기 신호를 추가하고 별도 검사 키로 확인하는 다른 기능입니다.",
"저장 폴더: 쓰기 권한과 충분한 여유 공간이 있는 위치를 선택하세요. 완료 시 폴더 자동 열기는 체크를 해제할 수 있습니다." & vbCrLf & vbCrLf &
"영상 품질 (CRF): 16~32, 기본 21입니다. 낮을수록 화질이 높고 파일이 커지는 경향이 있습니다. 같은 짧은 구간을 출력해 비교하세요." & vbCrLf & vbCrLf &
"움직임 분석 빈도: 초당 1·2·4프레임 중 선택합니다. 추적 계산의 빈도이며 최종 영상의 재생 프레임 수를 뜻하지 않습니다." & vbCrLf & vbCrLf &
"H.264 인코딩 속도: ultrafast부터 slow까지 선택합니다. 느린 설정은 더 오래 걸리며 같은 화질에서 용량을 줄이는 데 도움이 될 수 있습니다. 기본값은 medium입니다." & vbCrLf & vbCrLf &
"출력은 MP4 / H.264 영상 / AAC 오디오입니다. 원본에 소리가 없으면 출력도 무음입니다. ‘작업 중단’은 진행 중인 처리를 취소하며 이미 완료된 결과는 남습니다." & vbCrLf & vbCrLf &
"FFmpeg: 처음 실행 시 자동 설치를 지원합니다. 설치에 실패하면 인터넷과 저장 공간을 확인하고 ‘자동 설치 다시 시도’를 누르세요.",
"워터마크 설정의 라이브 시안은 문구·배치·밀도·애니메이션을 확인하는 설명용 화면입니다." & vbCrLf & vbCrLf &
"실제 영상을 보려면 ‘작업 목록’에서 한 파일을 선택하고 ‘선택 미리보기’를 누르세요. ‘영상 미리보기’에서 프레임을 새로 불러올 수 있습니다." & vbCrLf & vbCrLf &
"실제 영상 미리보기는 한 순간의 프레임입니다. 전체 움직임이나 소리를 확인하려면 짧게 인코딩한 MP4를 재생하세요. 숨은 식별 신호는 최종 내보내기에서 삽입되며 가시 효과 미리보기에는 표시되지 않습니다.",
"① ‘작업 목록 → 유출 ID 조회’를 여세요. ID 또는 배포 대상 이름으로 기록을 검색하고 생성 시각·출력 파일을 확인할 수 있습니다." & vbCrLf & vbCrLf &
"② ‘영상 ID 검사’는 영상 파일의 메타데이터에서 ID를 읽습니다. 재인코딩 과정에서 메타데이터가 사라지면 조회되지 않을 수 있습니다." & vbCrLf & vbCrLf &
"③ 숨은 신호는 ‘숨은 신호 검사’를 누른 다음 해당 배포본의 .vwmkey 파일, 검사할 영상 순서로 선택하세요. 결과에 검출 여부와 검사 프레임 수가 표시됩니다. 검사는 최대 2분이 걸릴 수 있습니다." & vbCrLf & vbCrLf &
"④ ‘기록 폴더 → keys’의 검사 키를 안전한 별도 위치에 백업하세요. 키는 영상과 함께 보내지 마세요. 키를 잃으면 해당 배포본의 숨은 신호를 검사할 수 없습니다." & vbCrLf & vbCrLf &
"검출은 해당 키에 대응하는 신호가 남았다는 보조 정보입니다. 소유권이나 유출자를 확정하지 않습니다. 자르기·회전·강한 복원/압축으로 미검출될 수 있으며, 미검출도 무단 배포가 없다는 뜻은 아닙니다.",
"로그인 실패: 계정 정보와 이용기간, 인터넷 연결을 확인하세요. 로그인 정보나 비밀번호를 작업 로그에 남기지 마세요." & vbCrLf & vbCrLf &
"인코딩 실패: ‘작업 로그’와 목록의 오류 내용을 확인하세요. 원본 파일을 다른 플레이어에서 열어보고, 저장 폴더의 권한·여유 공간과 FFmpeg 준비 상태를 점검하세요." & vbCrLf & vbCrLf &
"화면이 좁을 때: 설정 화면을 아래로 스크롤하세요. 사용 가이드는 왼쪽 메뉴 또는 F1 키로 열 수 있습니다. 글자가 긴 입력 칸은 방향키로 끝까지 확인할 수 있습니다." & vbCrLf & vbCrLf &
"업데이트: v1.0.7 이상은 시작 시 새 버전을 확인하며 사용자 선택 후 업데이터를 실행합니다. v1.0.6 이하는 상세페이지에서 최신 ZIP을 내려받아 새 폴더에 풀어 실행하세요. 이전 결과와 검사 키는 별도 백업해 두세요.",
"VideoWatermarkPRO는 AI로 워터마크를 지운 뒤에도 제거 흔적과 영상 훼손이 남아 자연스러운 무단 재사용을 어렵게 하는 도용 방지를 목표로 합니다." & vbCrLf & vbCrLf &
"지운 영역 주변이 뭉개지거나 움직임이 부자연스러워질 수 있지만, 영상 내용과 표시 설정·제거 도구에 따라 결과가 달라집니다. AI 제거 불가나 모든 제거본의 재사용 불가, 완전한 도용 차단을 보장하지 않습니다." & vbCrLf & vbCrLf &
"숨은 식별 신호는 배포본 확인을 돕는 별도 기능입니다. 원본과 검사 키를 보관하고, 배포 전 짧은 출력으로 시청 품질을 확인하세요.",
"① 왼쪽 메뉴의 ‘개선 요청’을 누르세요. 기능 개선·사용 불편·오류 제보·외부연동·기타 중 분류를 선택합니다." & vbCrLf & vbCrLf &
"② 내용은 필수이며 제목과 회신 연락처는 선택입니다. 어떤 화면에서 무엇을 했고 어떤 결과를 원했는지 적어주세요. 진단 정보를 포함해 최대 10,000자까지 보낼 수 있습니다." & vbCrLf & vbCrLf &
"③ 필요할 때만 ‘최근 오류 종류·환경 정보 포함’을 선택하세요. 영상 인코딩에서 기록한 오류 종류와 실행 환경을 추가하며 영상 파일·파일 경로·비밀번호·세션 토큰은 진단 내용에 넣지 않습니다. 직접 작성한 내용에는 비밀번호나 API 키를 넣지 마세요." & vbCrLf & vbCrLf &
"④ ‘개선요청 접수’를 누르면 현재 로그인한 계정으로 서버에 전달합니다. 성공하면 접수번호가 표시됩니다. 실패하면 입력 내용이 유지됩니다. 응답 시간 초과로 접수 여부가 불확실하면 중복 접수 전에 확인하세요."}
    ''' <summary>
    ''' Returns a new card each call; the caller places it and supplies openPage for guide sections
    ''' 0 to 6 and openFeedback for section 7.
    ''' </summary>
    Public Shared Function CreatePage(openPage As Action(Of Integer), openFeedback As Action) As Control
        Dim card As New ModernCard With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        ' The header row is fixed at 52 pixels, and the body row takes the rest of the height.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 52)) : grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' The title list stretches, while the button column stays 155 pixels wide.
        Dim header As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1} : header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155))
        Dim pages As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("맑은 고딕", 10.5F), .AccessibleName = "사용 가이드 항목"}
        pages.Items.AddRange(Titles)
        Dim open As New Button With {.Dock = DockStyle.Fill, .Text = "관련 화면 열기", .Margin = New Padding(12, 0, 0, 12)}
        Dim body As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = Theme.Paper, .ForeColor = Theme.Ink, .Font = New Font("맑은 고딕", 11.0F), .WordWrap = True, .ScrollBars = RichTextBoxScrollBars.Vertical, .DetectUrls = False, .AccessibleName = "상세 사용 설명"}
        ' Redraws the body whenever the selection changes, including the initial selection made at
        ' the end of CreatePage.
        AddHandler pages.SelectedIndexChanged, Sub()
                                                   Dim selectedIndex = pages.SelectedIndex
                                                   ' SelectedIndex is -1 when nothing is selected, so
                                                   ' there is nothing to show.
                                                   If selectedIndex < 0 Then Return
                                                   body.Text = Titles(selectedIndex) & vbCrLf & vbCrLf & Bodies(selectedIndex)
                                                   ' Selects just the title span to make it bold, then
                                                   ' collapses the selection to the start and scrolls
                                                   ' there, so a new section always opens at its top.
                                                   body.Select(0, Titles(selectedIndex).Length) : body.SelectionFont = New Font("맑은 고딕", 15.0F, FontStyle.Bold) : body.Select(0, 0) : body.ScrollToCaret()
                                               End Sub
        AddHandler open.Click, Sub()
                                   ' Section 7 is the feedback guide, so it opens the feedback
                                   ' screen instead of a page; the lookup table below therefore
                                   ' needs only seven entries.
                                   If pages.SelectedIndex = 7 Then openFeedback.Invoke() : Return
                                   ' Maps sections 0 to 6 to page indexes; for example, section 4
                                   ' maps to page 0, section 5 to page 4 and section 6 to page 1.
                                   Dim targets As Integer() = {0, 1, 2, 3, 0, 4, 1}
                                   ' Math.Max turns a missing selection (-1) into section 0.
                                   openPage.Invoke(targets(Math.Max(0, pages.SelectedIndex)))
                               End Sub
        ' Setting SelectedIndex last, after the handler is attached, fires it once so the body
        ' shows the first section on creation.
        header.Controls.Add(pages, 0, 0) : header.Controls.Add(open, 1, 0) : grid.Controls.Add(header, 0, 0) : grid.Controls.Add(body, 0, 1) : card.Controls.Add(grid) : pages.SelectedIndex = 0
        Return card
    End Function
End Class
