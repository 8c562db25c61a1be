Partial Class LoginForm
    Inherits Form

    Private ReadOnly idBox As New TextBox()
    Private ReadOnly passwordBox As New TextBox()
    Private ReadOnly submitButton As New Button()
    Private ReadOnly feedback As New Label()

End Class
