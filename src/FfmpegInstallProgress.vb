''' <summary>
''' Holds one progress report: a stage label, detail text and a percent.
''' </summary>
Friend NotInheritable Class FfmpegInstallProgress
    Public Property Stage As String = ""
    Public Property Details As String = ""
    Public Property Percent As Integer
End Class
