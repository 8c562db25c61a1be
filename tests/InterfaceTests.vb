Imports System.Reflection

Public Class InterfaceTests
    <Fact>
    Public Sub UsageGuideShowsEntriesAndOpensTheirScreens()
        Dim opened As New List(Of Integer)()
        Dim feedbackOpened = 0
        Using host As New Form()
            Dim page = UsageGuide.CreatePage(Sub(screen) opened.Add(screen), Sub() feedbackOpened += 1)
            host.Controls.Add(page)
            host.Show()
            Dim entries = FindAll(Of ComboBox)(page).Single()
            Dim openButton = FindAll(Of Button)(page).Single()
            Dim body = FindAll(Of RichTextBox)(page).Single()
            entries.SelectedIndex = 5
            Assert.StartsWith(UsageGuide.Titles(5), body.Text)
            Assert.Contains(UsageGuide.Bodies(5).Substring(0, 40), body.Text)
            openButton.PerformClick()
            Assert.Equal({4}, opened)
            entries.SelectedIndex = 7
            openButton.PerformClick()
            Assert.Equal(1, feedbackOpened)
            Assert.Equal({4}, opened)
        End Using
    End Sub

    <Fact>
    Public Async Function SidebarButtonsOpenTheirPages() As Task
        Dim titles = {"영상 작업 관리", "워터마크 보호 설정", "출력 및 인코딩", "영상 미리보기", "처리 로그", "사용 가이드"}
        Using session = Await SignIn(New FakeServer())
            Using main As New MainForm(session)
                main.Show()
                Dim header = DirectCast(GetType(MainForm).GetField("pageHeader", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(main), Label)
                Dim buttons = FindAll(Of SidebarButton)(main)
                For index = 5 To 0 Step -1
                    buttons(index).PerformClick()
                    Assert.Equal(titles(index), header.Text)
                    Dim shown = index
                    Assert.Equal(Enumerable.Range(0, 7).Select(Function(other) other = shown), buttons.Select(Function(button) button.IsActive))
                Next
                main.Close()
            End Using
        End Using
    End Function
End Class
