' Generates export IDs, keeps a CSV history of exports under the local application data folder,
' writes a readable sidecar text for one export, and searches the history. Append and Search share
' CsvPath and its six-column layout: Append quotes every field and writes a header only for a
' missing or empty file, and Search drops that first line. The sidecar points to the hidden-signal
' key file through InvisibleWatermark.RecordPath, which needs the XXXX-XXXX-XXXX ID shape that
' NewExportId produces.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>화면 유출 추적용 내보내기 식별 ID 생성 및 CSV 이력 저장소입니다.</summary>
Public NotInheritable Class HistoryEntry
    Public Property ExportId As String
    Public Property CreatedAt As String
    Public Property Recipient As String
    Public Property SourceFile As String
    Public Property OutputFile As String
    Public Property Sha256 As String
End Class

Public NotInheritable Class HistoryRepository
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Root folder also used by InvisibleWatermark.KeyDirectory, so history and key files sit side
    ''' by side.
    ''' </summary>
    Public Shared ReadOnly Property DataDirectory As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VideoWatermarkPRO")
        End Get
    End Property

    Public Shared ReadOnly Property CsvPath As String
        Get
            Return Path.Combine(DataDirectory, "export_history.csv")
        End Get
    End Property

    ''' <summary>
    ''' Builds 12 symbols from 12 random bytes, with dashes before the 5th and 9th, giving the
    ''' XXXX-XXXX-XXXX form RecordPath accepts. The 32-symbol alphabet leaves out I, O, 0 and 1, and
    ''' 256 is a multiple of 32, so Mod keeps every symbol equally likely; e.g. byte 200 Mod 32 = 8
    ''' picks J.
    ''' </summary>
    Public Shared Function NewExportId() As String
        Dim Alphabet = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim randomBytes(11) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(randomBytes)
        End Using
        Dim sb As New StringBuilder(14)
        For i = 0 To randomBytes.Length - 1
            If i = 4 OrElse i = 8 Then sb.Append("-"c)
            sb.Append(Alphabet(randomBytes(i) Mod Alphabet.Length))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Adds one row after the existing ones, so the file stays oldest-first. The timestamp is taken
    ''' here in local time with the invariant culture, not supplied by the caller.
    ''' </summary>
    Public Shared Sub Append(id As String, recipient As String, source As String, output As String, hash As String)
        Directory.CreateDirectory(DataDirectory)
        ' Checked before the writer opens the file, because opening in append mode creates it; an
        ' existing zero-length file also gets the header.
        Dim writeHeader = Not File.Exists(CsvPath) OrElse New FileInfo(CsvPath).Length = 0
        Using writer As New StreamWriter(CsvPath, True, New UTF8Encoding(True))
            If writeHeader Then writer.WriteLine("ExportId,CreatedAt,Recipient,SourceFile,OutputFile,SHA256")
            writer.WriteLine(String.Join(",",
                Csv(id), Csv(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)),
                Csv(recipient), Csv(source), Csv(output), Csv(hash)))
        End Using
    End Sub

    Public Shared Sub WriteSidecar(sidecarFile As String, id As String, options As WatermarkOptions,
                                   source As String, output As String, hash As String, width As Integer, height As Integer)
        Dim text As New StringBuilder()
        text.AppendLine("Video Watermark PRO - 내보내기 식별 정보")
        text.AppendLine("Created: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss zzz", CultureInfo.InvariantCulture))
        text.AppendLine("Watermark ID: " & If(options.ForensicId, id, "(사용 안 함)"))
        text.AppendLine("Recipient: " & options.Recipient.Replace(Chr(13), " ").Replace(Chr(10), " "))
        text.AppendLine("Copyright text: " & options.Text.Replace(Chr(13), " ").Replace(Chr(10), " "))
        text.AppendLine("Mode: " & options.Mode.ToString())
        text.AppendLine("Opacity: " & options.OpacityPercent.ToString(CultureInfo.InvariantCulture) & "%")
        text.AppendLine("Effect: " & options.Effect.ToString())
        text.AppendLine("Density: " & options.DensityPercent.ToString(CultureInfo.InvariantCulture) & "%")
        text.AppendLine("Motion tracking: " & options.TrackMotion.ToString())
        text.AppendLine("Motion analysis: frame-differencing (not person/object AI recognition)")
        text.AppendLine("Hidden signal: " & options.HiddenSignal.ToString())
        If options.HiddenSignal Then
            text.AppendLine("Hidden signal ID: " & id)
            text.AppendLine("Private verification key (keep separate from distributed video): " & InvisibleWatermark.RecordPath(id))
        End If
        text.AppendLine("Resolution: " & width.ToString() & "x" & height.ToString())
        text.AppendLine("Source file: " & source)
        text.AppendLine("Output file: " & output)
        text.AppendLine("SHA-256: " & hash)
        text.AppendLine("주의: 가시 ID와 숨은 신호는 별개입니다. 숨은 신호는 영상 변형에 따라 검출되지 않을 수 있으며, 소유권 인증이나 제거 방지를 보장하지 않습니다. 검사 키 파일은 영상과 함께 배포하지 말고 별도 백업하세요.")
        File.WriteAllText(sidecarFile, text.ToString(), New UTF8Encoding(True))
    End Sub

    ''' <summary>
    ''' Returns rows newest first; a missing file gives an empty list. A blank keyword matches every
    ''' row, otherwise a case-insensitive substring match on ID, recipient or source path; output
    ''' path and hash are not searched.
    ''' </summary>
    Public Shared Function Search(keyword As String) As List(Of HistoryEntry)
        Dim result As New List(Of HistoryEntry)
        If Not File.Exists(CsvPath) Then Return result
        Using parser As New FileIO.TextFieldParser(CsvPath, Encoding.UTF8)
            parser.TextFieldType = FileIO.FieldType.Delimited
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            Dim first = True
            While Not parser.EndOfData
                Dim fields = parser.ReadFields()
                ' The first record is taken as the header and dropped unchecked; rows with fewer
                ' than six fields are skipped, and extra fields are ignored.
                If first Then first = False : Continue While
                If fields Is Nothing OrElse fields.Length < 6 Then Continue While
                Dim entry = New HistoryEntry With {.ExportId = fields(0), .CreatedAt = fields(1), .Recipient = fields(2),
                                                    .SourceFile = fields(3), .OutputFile = fields(4), .Sha256 = fields(5)}
                If String.IsNullOrWhiteSpace(keyword) OrElse
                   entry.ExportId.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   entry.Recipient.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   entry.SourceFile.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0 Then result.Add(entry)
            End While
        End Using
        ' Rows were appended oldest first, so reversing puts the latest export on top.
        result.Reverse()
        Return result
    End Function

    ''' <summary>
    ''' Always quotes and doubles inner quotes, e.g. a"b becomes "a""b", so commas and line breaks
    ''' stay inside one field; Nothing becomes an empty quoted field.
    ''' </summary>
    Private Shared Function Csv(value As String) As String
        If value Is Nothing Then value = ""
        Return """" & value.Replace("""", """""") & """"
    End Function
End Class
