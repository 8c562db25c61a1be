Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the real WinForms controls of the main window and the usage guide, and reaches MainForm's
''' private fields and methods through reflection. Each MainForm test first signs in against
''' FakeServer, because the form is built from a signed-in session.
''' </summary>
Public Class InterfaceTests
    <Fact>
    Public Sub UsageGuideShowsEntriesAndOpensTheirScreens()
        ' CreatePage takes two callbacks: one receives a screen number, the other fires for the
        ' feedback entry. Recording both lets each click be traced to exactly one of them.
        Dim opened As New List(Of Integer)()
        Dim feedbackOpened = 0
        Using host As New Form()
            Dim page = UsageGuide.CreatePage(Sub(screen) opened.Add(screen), Sub() feedbackOpened += 1)
            host.Controls.Add(page)
            host.Show()
            ' Single() also asserts that the page holds exactly one control of each type, so
            ' adding a second ComboBox, Button or RichTextBox makes these lookups fail instead of
            ' silently picking one.
            Dim entries = FindAll(Of ComboBox)(page).Single()
            Dim openButton = FindAll(Of Button)(page).Single()
            Dim body = FindAll(Of RichTextBox)(page).Single()
            ' Setting SelectedIndex raises the selection handler, which fills the body with the
            ' entry's title followed by its text. Only the first 40 characters of the text are
            ' compared, so the rest of the body can change freely.
            entries.SelectedIndex = 5
            Assert.StartsWith(UsageGuide.Titles(5), body.Text)
            Assert.Contains(UsageGuide.Bodies(5).Substring(0, 40), body.Text)
            openButton.PerformClick()
            ' Entry 5 sends screen 4, so the number passed to the callback is not the entry index.
            Assert.Equal({4}, opened)
            entries.SelectedIndex = 7
            openButton.PerformClick()
            ' Entry 7 reaches the feedback callback instead. The list of opened screens still
            ' holding only 4 proves the click did not also call the screen callback.
            Assert.Equal(1, feedbackOpened)
            Assert.Equal({4}, opened)
        End Using
    End Sub

    <Fact>
    Public Async Function SidebarButtonsOpenTheirPages() As Task
        ' Header texts in sidebar order; each must equal the page header exactly after its button
        ' is clicked.
        Dim titles = {"영상 작업 관리", "워터마크 보호 설정", "출력 및 인코딩", "영상 미리보기", "처리 로그", "사용 가이드"}
        Using session = Await SignIn(New FakeServer())
            Using main As New MainForm(session)
                main.Show()
                Dim header = Member(Of Label)(main, "pageHeader")
                Dim buttons = FindAll(Of SidebarButton)(main)
                ' Walking from the last page down means each click moves to a different page, so a
                ' header left from the previous step cannot pass the check.
                For index = 5 To 0 Step -1
                    buttons(index).PerformClick()
                    Assert.Equal(titles(index), header.Text)
                    ' Copies the loop variable so the lambda below compares against this
                    ' iteration's value.
                    Dim shown = index
                    ' Seven buttons are expected, one more than the six titled pages. Only the
                    ' clicked one may report IsActive, so the seventh must stay inactive
                    ' throughout.
                    Assert.Equal(Enumerable.Range(0, 7).Select(Function(other) other = shown), buttons.Select(Function(button) button.IsActive))
                Next
                main.Close()
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function VideoListTakesDroppedFilesAndRemovesThem() As Task
        Using session = Await SignIn(New FakeServer())
            Using main As New MainForm(session)
                main.Show()
                Dim grid = Member(Of DataGridView)(main, "fileTable")
                Dim counter = Member(Of Label)(main, "countAll")
                Dim hint = Member(Of Label)(main, "emptyFileHint")
                ' The drop holds the audio clip twice, the moving-box clip and the Root folder.
                ' Only two rows are expected, so the repeated path and the folder must both be
                ' left out.
                Dim dropped As New DataObject(DataFormats.FileDrop, New String() {ClipWithAudio.Value, MovingBoxClip.Value, Root, ClipWithAudio.Value})
                ' Invoking the protected Control.OnDragDrop through reflection still dispatches to
                ' the form's override, which feeds it the drop without a real drag operation.
                GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {New DragEventArgs(dropped, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
                Assert.Equal(2, grid.Rows.Count)
                Assert.Equal("2", counter.Text)
                Assert.False(hint.Visible)

                ' With only row 1 selected, removal must leave the audio clip. This shows that
                ' rows keep drop order and that only selected rows are removed.
                grid.ClearSelection()
                grid.Rows(1).Selected = True
                Member(Of ModernButton)(main, "btnRemove").PerformClick()
                Assert.Equal(ClipWithAudio.Value, DirectCast(grid.Rows.Cast(Of DataGridViewRow)().Single().DataBoundItem, VideoItem).FilePath)
                Assert.Equal("1", counter.Text)
                ' Clearing empties the grid, resets the counter to 0 and shows the empty-list hint
                ' again.
                Member(Of ModernButton)(main, "btnClear").PerformClick()
                Assert.Equal(0, grid.Rows.Count)
                Assert.Equal("0", counter.Text)
                Assert.True(hint.Visible)
                main.Close()
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function ExportSettingsAreReadFromTheControls() As Task
        Using session = Await SignIn(New FakeServer())
            Using main As New MainForm(session)
                main.Show()
                ' The padded text and recipient check that CollectOptions trims both values.
                Member(Of TextBox)(main, "watermarkText").Text = "  © QA COPY  "
                Member(Of ComboBox)(main, "modeBox").SelectedItem = "강력형 (strong)"
                Member(Of ComboBox)(main, "effectBox").SelectedIndex = 2
                ' 175 comes back unchanged, so the density box accepts values above 100.
                Member(Of NumericUpDown)(main, "densityPercentBox").Value = 175
                Member(Of NumericUpDown)(main, "opacityPercentBox").Value = 40
                Member(Of TextBox)(main, "recipient").Text = " Partner A "
                Dim folder = Path.Combine(Root, "picked")
                ' The folder is wrapped in double quotes here, but the collected options must
                ' carry it without them.
                Member(Of TextBox)(main, "outputFolder").Text = """" & folder & """"
                Member(Of ComboBox)(main, "presetBox").SelectedItem = "ultrafast"
                Member(Of ComboBox)(main, "fpsBox").SelectedItem = "4"
                ' CollectOptions is private, so it is fetched by reflection. Anything it throws
                ' therefore arrives wrapped in a TargetInvocationException.
                Dim collect = GetType(MainForm).GetMethod("CollectOptions", BindingFlags.NonPublic Or BindingFlags.Instance)

                Dim options = DirectCast(collect.Invoke(main, Nothing), WatermarkOptions)
                Assert.Equal("© QA COPY", options.Text)
                Assert.Equal(WatermarkMode.Strong, options.Mode)
                ' Effect index 2 maps to Wave.
                Assert.Equal(WatermarkEffect.Wave, options.Effect)
                ' The fpsBox choice "4" becomes MotionSamplesPerSecond.
                Assert.Equal({175, 40, 4}, {options.DensityPercent, options.OpacityPercent, options.MotionSamplesPerSecond})
                ' The form never receives the tool paths here, yet they must equal the stubs that
                ' TestEnvironment put first on PATH.
                Assert.Equal({"Partner A", "ultrafast", folder, Ffmpeg, Ffprobe}, {options.Recipient, options.Preset, options.OutputDirectory, options.FfmpegPath, options.FfprobePath})

                ' Text made only of spaces trims to empty and must be rejected with an
                ' ArgumentException that carries the exact Korean prompt.
                Member(Of TextBox)(main, "watermarkText").Text = "   "
                Dim failure = Assert.Throws(Of TargetInvocationException)(Function() collect.Invoke(main, Nothing))
                Assert.IsType(Of ArgumentException)(failure.InnerException)
                Assert.Equal("워터마크 문구를 입력하세요.", failure.InnerException.Message)
                main.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads a private instance field of MainForm by name and casts it. A wrong or renamed name
    ''' makes GetField return Nothing, and the call then fails with a NullReferenceException.
    ''' </summary>
    Private Shared Function Member(Of T)(main As MainForm, name As String) As T
        Return DirectCast(GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(main), T)
    End Function
End Class
