''' <summary>
''' These are the data types shared by the app. They cover watermark settings with their defaults
''' and probed video dimensions. A list item tells bindings about status and export-ID changes.
''' There are also track samples, export progress and results, an API reply, and the serialized
''' request for user API calls. Display size is derived from rotation, and item size is re-read from
''' disk on each access.
''' </summary>
Public Enum WatermarkEffect
    Fixed
    Moving
    Wave
End Enum

Public Enum WatermarkMode
    Basic
    Distributed
    Strong
End Enum

Public NotInheritable Class WatermarkOptions
    ''' <summary>
    ''' These initial values are the defaults for a new settings object.
    ''' </summary>
    Public Property Text As String = "© SAMPLE VIDEO"
    Public Property OpacityPercent As Integer = 21
    Public Property Mode As WatermarkMode = WatermarkMode.Distributed
    Public Property Effect As WatermarkEffect = WatermarkEffect.Fixed
    Public Property DensityPercent As Integer = 100
    Public Property TrackMotion As Boolean = True
    Public Property ForensicId As Boolean = True
    Public Property HiddenSignal As Boolean = True
    Public Property Recipient As String = ""
    Public Property Crf As Integer = 21
    Public Property Preset As String = "medium"
    Public Property MotionSamplesPerSecond As Integer = 2
    Public Property OutputDirectory As String = ""
    Public Property FfmpegPath As String = ""
    Public Property FfprobePath As String = ""
End Class

Public NotInheritable Class VideoInfo
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Rotation As Integer
    Public Property DurationSeconds As Double

    ''' <summary>
    ''' This holds the width after rotation is applied, so a quarter turn swaps the stored
    ''' dimensions.
    ''' </summary>
    Public ReadOnly Property DisplayWidth As Integer
        Get
            ' VB Mod keeps the dividend's sign, hence Math.Abs. For example, Rotation -270 gives
            ' -90, which becomes 90, so a 1920x1080 stream reports 1080 wide. Rotation 180 gives 0
            ' and leaves the width unchanged.
            Return If(Math.Abs(Rotation Mod 180) = 90, Height, Width)
        End Get
    End Property

    Public ReadOnly Property DisplayHeight As Integer
        Get
            Return If(Math.Abs(Rotation Mod 180) = 90, Width, Height)
        End Get
    End Property
End Class

''' <summary>
''' Change notification lets bound grids refresh a row when its status or export ID changes.
''' </summary>
Public NotInheritable Class VideoItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New(path As String)
        FilePath = path
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property FilePath As String
    Public ReadOnly Property FileName As String
        Get
            Return System.IO.Path.GetFileName(FilePath)
        End Get
    End Property

    ''' <summary>
    ''' This initial status is shown until processing sets another.
    ''' </summary>
    Private currentStatus As String = "대기"
    Public Property Status As String
        Get
            Return currentStatus
        End Get
        Set(value As String)
            ' An ordinal compare means the event fires only on a real change, so assigning the
            ' same text causes no redundant refresh.
            If Not String.Equals(currentStatus, value, StringComparison.Ordinal) Then
                currentStatus = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Status)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The "-" placeholder is shown until an export assigns an ID.
    ''' </summary>
    Private currentExportId As String = "-"
    Public Property ExportId As String
        Get
            Return currentExportId
        End Get
        Set(value As String)
            If Not String.Equals(currentExportId, value, StringComparison.Ordinal) Then
                currentExportId = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(ExportId)))
            End If
        End Set
    End Property

    Public ReadOnly Property SizeText As String
        Get
            Try
                ' The file is read on every access. Bytes are divided by 1024 twice and shown with
                ' one decimal, for example 5,242,880 bytes gives "5.0 MB". Any failure, such as a
                ' missing file, gives "-".
                Return (New System.IO.FileInfo(FilePath).Length / 1024.0 / 1024.0).ToString("N1") & " MB"
            Catch
                Return "-"
            End Try
        End Get
    End Property
End Class

Public NotInheritable Class TrackPoint
    Public Property TimeSeconds As Double
    Public Property XRatio As Double
    Public Property YRatio As Double
    Public Property Detected As Boolean
End Class

Public NotInheritable Class ExportProgress
    Public Property Percent As Double
    Public Property Message As String
End Class

Public NotInheritable Class ExportResult
    Public Property OutputPath As String
    Public Property ExportId As String
    Public Property HashSha256 As String
End Class

''' <summary>
''' Values are set only through the constructor, and Expiration defaults to Nothing when not given.
''' </summary>
Public NotInheritable Class ApiResult
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property Expiration As DateTime?

    Public Sub New(ok As Boolean, description As String, Optional expiry As DateTime? = Nothing)
        Success = ok
        Message = description
        Expiration = expiry
    End Sub
End Class

''' <summary>
''' The DataMember names set the serialized keys, so RequestType is written as "type", UserId as
''' "id" and Password as "pw".
''' </summary>
<System.Runtime.Serialization.DataContract>
Friend NotInheritable Class UserApiRequest
    <System.Runtime.Serialization.DataMember(Name:="type")>
    Public Property RequestType As String

    <System.Runtime.Serialization.DataMember(Name:="id")>
    Public Property UserId As String

    <System.Runtime.Serialization.DataMember(Name:="pw")>
    Public Property Password As String

    <System.Runtime.Serialization.DataMember(Name:="programId")>
    Public Property ProgramId As Integer

    <System.Runtime.Serialization.DataMember(Name:="sessionToken")>
    Public Property SessionToken As String
End Class
