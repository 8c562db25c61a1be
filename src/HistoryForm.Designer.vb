Partial Class HistoryForm
    Inherits Form

    Private ReadOnly searchBox As New TextBox()
    Private ReadOnly table As New DataGridView()
    Private ReadOnly hint As New Label()
    Private ReadOnly scanButton As New Button()
End Class
