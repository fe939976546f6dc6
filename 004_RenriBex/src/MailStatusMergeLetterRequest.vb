' Carries the job statuses, together with tracking and letter-attachment flags and alignment
' settings, for a mail-status merge letter request.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Public Class MailStatusMergeLetterRequest
    Public Property JobStatuses As IList(Of JobStatusRequest)
    Public Property AppendUspsTracking As Boolean
    Public Property AttachLetter As Boolean
    Public Property EmbedTrackingNumber As Boolean
    ''' <summary>
    ''' Both alignment enums are read and written in JSON as their member names rather than as
    ''' numbers.
    ''' </summary>
    <JsonConverter(GetType(JsonStringEnumConverter))>
    Public Property HorizontalAlignment As HorizontalAlignmentType
    <JsonConverter(GetType(JsonStringEnumConverter))>
    Public Property VerticalAlignment As VerticalAlignmentType


End Class
