''' <summary>
''' Startup runs in a fixed order: update check, login dialog, then the main window, all sharing one
''' ApiSession. A successful update launch or a failed login ends the program before the main form
''' is created. The Finally block logs out synchronously before the session is disposed.
''' </summary>
Friend NotInheritable Class Program
    Private Sub New()
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Exceptions on the UI thread are shown in a message box with the exception text.
        AddHandler Application.ThreadException, AddressOf OnThreadException
        ' When this returns True, the program exits before any session is created.
        If UpdateService.CheckAndLaunch() Then Return
        Using session As New ApiSession()
            Using login As New LoginForm(session)
                ' Continuing needs both an OK dialog result and an authenticated session.
                If login.ShowDialog() <> DialogResult.OK OrElse Not session.IsAuthenticated Then Return
            End Using

            Try
                Using mainView As New MainForm(session)
                    Application.Run(mainView)
                End Using
            Catch ex As Exception
                MessageBox.Show("프로그램 실행 중 오류가 발생했습니다." & Environment.NewLine & ex.Message, "Video Watermark PRO", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Try
                    ' This blocks until logout finishes, so it completes even after a main-form
                    ' error and before the session is disposed.
                    session.LogoutAsync().GetAwaiter().GetResult()
                Catch ex As Exception
                    ' 프로그램 종료 중 서버만 일시적으로 응답하지 않는 상황은 허용합니다.
                End Try
            End Try
        End Using
    End Sub

    Private Shared Sub OnThreadException(sender As Object, e As Threading.ThreadExceptionEventArgs)
        MessageBox.Show("화면 처리 중 오류가 발생했습니다." & Environment.NewLine & e.Exception.Message, "Video Watermark PRO", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
