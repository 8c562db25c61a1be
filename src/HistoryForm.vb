' Shows the export history in a searchable grid and offers three ways to find which export a
' leaked video came from: typing an ID or recipient, reading the wm_id metadata tag with ffprobe,
' or scanning for the hidden signal with a key file. Each of these paths ends in ReloadHistory,
' which refreshes the grid and the footer hint. The ffprobe path comes from the constructor when
' that file exists and otherwise from a lookup. The form-wide cancellation source is cancelled on
' close, which stops a hidden-signal scan that is still running.
Imports System.IO
Imports System.Threading

Public NotInheritable Class HistoryForm

    ''' <summary>
    ''' Used by both inspections in preference to a located ffprobe, but only while the file exists.
    ''' </summary>
    Private ReadOnly selectedProbe As String
    ''' <summary>
    ''' Cancelled in FormClosed; its token is handed to the background scan so closing the form
    ''' aborts it.
    ''' </summary>
    Private ReadOnly lifetime As New CancellationTokenSource()

    Public Sub New(Optional ByVal configuredProbe As String = "")
        selectedProbe = configuredProbe

        Text = "유출 식별 ID 조회 | Video Watermark PRO"
        Icon = BrandAssets.CreateIcon()
        Size = New Size(1040, 640)
        MinimumSize = New Size(760, 480)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("맑은 고딕", 9.5!)
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(246, 248, 251)

        Dim filters As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .Padding = New Padding(16, 15, 16, 10),
            .ColumnCount = 4
        }
        filters.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        filters.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
        filters.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        filters.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))

        searchBox.Dock = DockStyle.Fill
        searchBox.Margin = New Padding(0, 5, 10, 0)
        searchBox.Font = New Font("맑은 고딕", 11.0!)

        Dim searchButton As New Button With {.Text = "검색", .Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 8, 0)}
        Dim inspectButton As New Button With {.Text = "영상 ID 검사", .Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 8, 0)}
        Dim folderButton As New Button With {.Text = "기록 폴더", .Dock = DockStyle.Fill, .Margin = New Padding(0)}

        AddHandler searchButton.Click, Sub() ReloadHistory()
        AddHandler inspectButton.Click, Sub() InspectVideoId()
        AddHandler folderButton.Click, Sub() OpenDataFolder()
        ' Enter runs the search, and SuppressKeyPress keeps the key from reaching the text box.
        AddHandler searchBox.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Return Then
                                              ReloadHistory()
                                              e.SuppressKeyPress = True
                                          End If
                                      End Sub

        filters.Controls.Add(searchBox, 0, 0)
        filters.Controls.Add(searchButton, 1, 0)
        filters.Controls.Add(inspectButton, 2, 0)
        filters.Controls.Add(folderButton, 3, 0)

        table.Dock = DockStyle.Fill
        table.ReadOnly = True
        table.AllowUserToAddRows = False
        table.AllowUserToDeleteRows = False
        ' Only the six columns below are shown; each binds to a HistoryEntry property through
        ' DataPropertyName.
        table.AutoGenerateColumns = False
        table.RowHeadersVisible = False
        table.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        table.MultiSelect = False
        table.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        table.RowTemplate.Height = 32
        table.BackgroundColor = Color.White
        table.BorderStyle = BorderStyle.None
        table.ColumnHeadersHeight = 38
        table.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        table.EnableHeadersVisualStyles = False
        table.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(233, 240, 249)
        table.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(35, 48, 66)

        table.Columns.Add(Column("ExportId", "식별 ID", 150))
        table.Columns.Add(Column("CreatedAt", "생성 시각", 150))
        table.Columns.Add(Column("Recipient", "배포 대상", 140))
        table.Columns.Add(Column("SourceFile", "원본 파일", 260))
        table.Columns.Add(Column("OutputFile", "출력 파일", 330))
        table.Columns.Add(Column("Sha256", "SHA-256", 260))

        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 82,
            .Padding = New Padding(16, 10, 16, 10),
            .ColumnCount = 4
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 135))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        hint.Text = "ID 또는 배포 대상 이름으로 검색할 수 있습니다."
        hint.ForeColor = Color.FromArgb(85, 97, 110)
        hint.Dock = DockStyle.Fill
        hint.TextAlign = ContentAlignment.MiddleLeft

        Dim copyButton As New Button With {.Text = "선택 ID 복사", .Dock = DockStyle.Fill, .Margin = New Padding(4, 0, 4, 0)}
        Dim closeButton As New Button With {.Text = "닫기", .Dock = DockStyle.Fill, .Margin = New Padding(4, 0, 0, 0)}
        AddHandler copyButton.Click, Sub()
                                         Dim selected = SelectedEntry()
                                         If selected IsNot Nothing Then Clipboard.SetText(selected.ExportId)
                                     End Sub
        AddHandler closeButton.Click, Sub() Close()
        footer.Controls.Add(hint, 0, 0)
        scanButton.Text = "숨은 신호 검사"
        scanButton.Dock = DockStyle.Fill
        scanButton.Margin = New Padding(4, 0, 4, 0)
        AddHandler scanButton.Click, AddressOf InspectHiddenSignal
        footer.Controls.Add(scanButton, 1, 0)
        footer.Controls.Add(copyButton, 2, 0)
        footer.Controls.Add(closeButton, 3, 0)

        ' WinForms docks controls in reverse order of addition, so the Fill grid is added first
        ' and gets only the space left after the top and bottom panels.
        Controls.Add(table)
        Controls.Add(footer)
        Controls.Add(filters)

        ' Loads the full list once the form is shown, since the search box starts empty.
        AddHandler Load, Sub() ReloadHistory()
        AddHandler FormClosed, Sub() lifetime.Cancel()
    End Sub

    Private Shared Function Column(ByVal fieldName As String, ByVal headerText As String, ByVal width As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {
            .DataPropertyName = fieldName,
            .HeaderText = headerText,
            .Width = width,
            .MinimumWidth = 90,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
    End Function

    ''' <summary>
    ''' The trimmed search text goes to the repository, and the result becomes the grid's data
    ''' source. A read error shows a warning and leaves the previous rows in place.
    ''' </summary>
    Private Sub ReloadHistory()
        Try
            Dim rows = HistoryRepository.Search(searchBox.Text.Trim())
            table.DataSource = rows
            hint.Text = rows.Count.ToString() & "건 / 식별 ID 또는 배포 대상 이름으로 검색"
        Catch ex As Exception
            MessageBox.Show("식별 기록 읽기 오류: " & ex.Message, "확인", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no current row or its bound item is not a HistoryEntry.
    ''' </summary>
    Private Function SelectedEntry() As HistoryEntry
        If table.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(table.CurrentRow.DataBoundItem, HistoryEntry)
    End Function

    Private Sub InspectVideoId()
        ' Prefers the configured ffprobe and falls back to a lookup when that file is missing.
        Dim probe = If(File.Exists(selectedProbe), selectedProbe, FfmpegTools.FindExecutable("ffprobe.exe", ""))
        If String.IsNullOrWhiteSpace(probe) Then
            MessageBox.Show("FFmpeg 자동 설치가 아직 완료되지 않았습니다. 설치 완료 후 다시 조회하세요.", "FFmpeg 준비 중", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dialog As New OpenFileDialog()
            dialog.Title = "식별할 영상 선택"
            dialog.Filter = "동영상|*.mp4;*.mov;*.mkv;*.m4v;*.avi|모든 파일|*.*"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The ffprobe options print only the wm_id container tag, one "key=value" line per
                ' entry without section wrappers.
                Dim args = "-v error -show_entries format_tags=wm_id -of default=noprint_wrappers=1 " & FfmpegTools.QuotePath(dialog.FileName)
                ' The call is not awaited and gets no cancellation token, so closing the form does
                ' not stop it.
                Dim output = FfmpegTools.RunCapture(probe, args, CancellationToken.None, Nothing)
                Dim identifier = ""
                ' CRLF is listed first so it counts as one separator, and empty entries are
                ' dropped. For example, the output "TAG:wm_id=AB12\r\n" yields the identifier
                ' "AB12".
                For Each line In output.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    If line.StartsWith("TAG:wm_id=", StringComparison.OrdinalIgnoreCase) Then
                        identifier = line.Substring("TAG:wm_id=".Length).Trim()
                        Exit For
                    End If
                Next

                If identifier.Length = 0 Then
                    MessageBox.Show("이 영상에는 읽을 수 있는 유출 식별 메타데이터가 없습니다." & Environment.NewLine &
                                    "메타데이터가 삭제된 경우 영상의 반복 워터마크에 표시된 ID로 검색하세요.",
                                    "ID 미발견", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' Placing the ID in the search box and reloading narrows the grid to matching rows
                ' before the result is shown.
                searchBox.Text = identifier
                ReloadHistory()
                MessageBox.Show("영상에서 확인된 ID: " & identifier, "유출 식별", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("영상 ID 조회 오류: " & ex.Message, "확인", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub OpenDataFolder()
        Try
            ' CreateDirectory does nothing when the folder already exists, and otherwise creates
            ' it so Explorer has something to open.
            Directory.CreateDirectory(HistoryRepository.DataDirectory)
            Process.Start("explorer.exe", FfmpegTools.QuotePath(HistoryRepository.DataDirectory))
        Catch ex As Exception
            MessageBox.Show(ex.Message, "폴더 열기 오류", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub InspectHiddenSignal(ByVal sender As Object, ByVal e As EventArgs)
        Dim probe = If(File.Exists(selectedProbe), selectedProbe, FfmpegTools.FindExecutable("ffprobe.exe", ""))
        ' ffmpeg.exe is expected next to ffprobe. When no probe is found, the path stays empty and
        ' the File.Exists check below stops the scan.
        Dim ffmpeg = If(String.IsNullOrWhiteSpace(probe), "", Path.Combine(Path.GetDirectoryName(probe), "ffmpeg.exe"))
        If Not File.Exists(ffmpeg) Then
            MessageBox.Show(Me, "FFmpeg 설치 완료 후 다시 검사하세요.", "검사 준비")
            Return
        End If
        Try
            Dim record As HiddenSignalRecord
            Using keyDialog As New OpenFileDialog With {
                .Title = "검사할 배포본의 키 선택 (영상과 함께 배포하지 마세요)",
                .Filter = "숨은 신호 검사 키|*.vwmkey",
                .InitialDirectory = InvisibleWatermark.KeyDirectory
            }
                Dim selected = SelectedEntry()
                ' Preselects the key file for the highlighted row when one exists, but the user
                ' can still pick any key.
                If selected IsNot Nothing AndAlso File.Exists(InvisibleWatermark.RecordPath(selected.ExportId)) Then
                    keyDialog.FileName = InvisibleWatermark.RecordPath(selected.ExportId)
                End If
                ' Returning here still runs the Finally block, so cancelling either dialog also
                ' re-enables the button and reloads the history.
                If keyDialog.ShowDialog(Me) <> DialogResult.OK Then Return
                record = InvisibleWatermark.ReadRecord(keyDialog.FileName)
            End Using

            Dim videoPath As String
            Using dialog As New OpenFileDialog With {
                .Title = "숨은 신호를 검사할 영상 선택",
                .Filter = "동영상|*.mp4;*.mov;*.mkv;*.m4v;*.avi|모든 파일|*.*"
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                videoPath = dialog.FileName
            End Using

            ' Disabled during the scan so it cannot start twice. Finally turns it back on.
            scanButton.Enabled = False
            hint.Text = "숨은 신호 검사 중… 최대 2분"
            ' The scan runs on a thread-pool thread so the UI stays responsive, and it is tied to
            ' the form's cancellation token.
            Dim result = Await Task.Run(Function() InvisibleWatermark.InspectVideo(ffmpeg, probe, videoPath, record, lifetime.Token))
            ' The form may have closed while the scan was awaited, and a disposed form must not be
            ' touched.
            If IsDisposed Then Return
            ' Fewer than 8 frames is reported as insufficient data whatever Detected says. For
            ' example, with 5 frames and Detected true, the verdict is still insufficient.
            Dim verdict = If(result.Frames < 8, "검사 자료 부족", If(result.Detected, "키에 대응하는 숨은 신호 검출", "숨은 신호 미검출"))
            MessageBox.Show(Me, verdict & Environment.NewLine &
                            "배포 ID: " & result.ExportId & Environment.NewLine &
                            "기준 이상 프레임: " & result.PassingFrames.ToString() & "/" & result.Frames.ToString() & " · 중앙 점수: " & result.MedianScore.ToString("F2") & Environment.NewLine & Environment.NewLine &
                            "점수는 확률이 아닙니다. 미검출은 원본임을 뜻하지 않습니다." & Environment.NewLine &
                            "자르기·회전·강한 복원/압축으로 신호가 사라질 수 있으며, 검출은 소유권 인증이 아닙니다." & Environment.NewLine &
                            "검사 키는 ‘기록 폴더 → keys’에 있습니다. 영상과 분리하여 백업하세요.",
                            "숨은 신호 검사", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As OperationCanceledException
            ' This is raised when the form-closing cancellation reaches the scan, or when the scan
            ' itself throws a cancellation.
            If Not IsDisposed Then MessageBox.Show(Me, "검사가 취소되었거나 제한 시간(2분)을 초과했습니다.", "검사 종료")
        Catch ex As Exception
            If Not IsDisposed Then MessageBox.Show(Me, "숨은 신호 검사 오류: " & ex.Message, "검사 오류", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' In a single-line If, both colon-separated statements belong to Then, so nothing runs
            ' after disposal.
            If Not IsDisposed Then scanButton.Enabled = True : ReloadHistory()
        End Try
    End Sub
End Class
