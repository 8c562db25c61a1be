''' <summary>
''' Application colour palette held as shared read-only Color values, from light backgrounds through
''' dark navy tones to blue, teal and red accents. The private constructor blocks instances, so
''' callers read each colour straight from the class.
''' </summary>
Friend NotInheritable Class Theme
    Public Shared ReadOnly Canvas As Color = Color.FromArgb(244, 247, 252)
    Public Shared ReadOnly Paper As Color = Color.White
    Public Shared ReadOnly Navy As Color = Color.FromArgb(19, 32, 54)
    Public Shared ReadOnly Sidebar As Color = Color.FromArgb(23, 37, 61)
    Public Shared ReadOnly Ink As Color = Color.FromArgb(30, 43, 65)
    Public Shared ReadOnly Muted As Color = Color.FromArgb(111, 123, 144)
    Public Shared ReadOnly Blue As Color = Color.FromArgb(45, 99, 229)
    Public Shared ReadOnly BlueLight As Color = Color.FromArgb(231, 239, 255)
    Public Shared ReadOnly Outline As Color = Color.FromArgb(226, 234, 245)
    Public Shared ReadOnly Teal As Color = Color.FromArgb(34, 174, 146)
    Public Shared ReadOnly Red As Color = Color.FromArgb(213, 77, 93)
    Private Sub New()
    End Sub
End Class
