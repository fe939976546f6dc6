' Holds the options for a confirmation-of-mailing request; the two alignment enums are read and
' written in JSON as their names, not numbers.
Imports System.Text.Json.Serialization

Public Class ConfirmationOfMailingRequest
    Public Property AttachConfirmationOfMailing As Boolean
    Public Property JobStatuses As IList(Of JobStatusRequest)
    Public Property EmbedTrackingNumber As Boolean
    <JsonConverter(GetType(JsonStringEnumConverter))> Public Property HorizontalAlignment As HorizontalAlignmentType
    <JsonConverter(GetType(JsonStringEnumConverter))> Public Property VerticalAlignment As VerticalAlignmentType
End Class
