' Defines the data contracts for a feedback submission and its reply. The DataMember names fix the
' serialized field names, independent of the property names.
Imports System.Runtime.Serialization

<DataContract>
Friend NotInheritable Class FeedbackRequest
    ''' <summary>
    ''' New requests default to "Submit" unless the caller sets another type.
    ''' </summary>
    <DataMember(Name:="type")> Public Property RequestType As String = "Submit"
    <DataMember(Name:="id")> Public Property Id As String
    ''' <summary>
    ''' Property and wire names differ here and on Token and Version, so renaming a property does
    ''' not change the serialized field.
    ''' </summary>
    <DataMember(Name:="programId")> Public Property ProductId As Integer
    <DataMember(Name:="sessionToken")> Public Property Token As String
    <DataMember(Name:="category")> Public Property Category As String
    <DataMember(Name:="subject")> Public Property Subject As String
    <DataMember(Name:="message")> Public Property Message As String
    <DataMember(Name:="contact")> Public Property Contact As String
    <DataMember(Name:="programVersion")> Public Property Version As String
    <DataMember(Name:="clientTime")> Public Property ClientTime As String
End Class

<DataContract>
Public NotInheritable Class FeedbackResult
    <DataMember(Name:="success")> Public Property Success As Boolean
    ''' <summary>
    ''' Declared as Long, so the reply's id must fit in 64 bits.
    ''' </summary>
    <DataMember(Name:="feedbackId")> Public Property FeedbackId As Long
    <DataMember(Name:="message")> Public Property Message As String
End Class
