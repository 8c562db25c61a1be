' Loads the embedded brand logo once into a shared bitmap and builds a fresh icon from the
' embedded icon resource on each request.
Imports System.IO

Friend NotInheritable Class BrandAssets
    Public Shared ReadOnly Logo As Bitmap = LoadLogo()

    Private Sub New()
    End Sub

    Private Shared Function LoadLogo() As Bitmap
        Using stream As Stream = GetType(BrandAssets).Assembly.GetManifestResourceStream("VideoWatermarkPRO.BrandLogo.png")
            Using source As Image = Image.FromStream(stream)
                ' The copy lets the stream and source image be disposed here, since an image from
                ' Image.FromStream needs its stream kept open.
                Return New Bitmap(source)
            End Using
        End Using
    End Function

    Public Shared Function CreateIcon() As Icon
        Using stream As Stream = GetType(BrandAssets).Assembly.GetManifestResourceStream("VideoWatermarkPRO.BrandIcon.ico")
            Using iconResource As New Icon(stream)
                ' The clone outlives the disposed icon and stream, so each caller owns and
                ' disposes its own icon.
                Return DirectCast(iconResource.Clone(), Icon)
            End Using
        End Using
    End Function
End Class
