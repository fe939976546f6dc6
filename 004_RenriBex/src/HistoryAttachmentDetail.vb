''' <summary>
''' Links a history record to a file by ID, optionally carrying file details.
''' </summary>
Public Class HistoryAttachmentDetail

    Public Property HistoryAttachmentID As Integer?
    Public Property HistoryID As Integer?
    Public Property FileID As Integer?
    Public Property File As HistoryAttachmentFile

End Class
