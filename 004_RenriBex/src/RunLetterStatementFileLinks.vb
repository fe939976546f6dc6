''' <summary>
''' Holds one generated statement file: its token, name, export type and URL, and the entity it
''' belongs to. It also carries the original and current report-separation settings for that entity.
''' </summary>
Public Class RunLetterStatementFileLinks

    Public Property Token As String
    Public Property FileName As String
    Public Property ExportType As Integer
    Public Property URL As String

    Public Property EntityType As Int32
    Public Property EntityKeyID As Int32

    Public Property OriginalEntityKeyID As Int32
    Public Property ReportSeparationTrackingID As Int32
    Public Property IsOwnerBatchOverridden As Boolean
    Public Property ReportSeparationType As Int32
    Public Property OriginalReportSeparationType As Int32
End Class
