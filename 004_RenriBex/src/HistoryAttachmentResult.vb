''' <summary>
''' Pairs a sent history attachment with the returned one and a PFDataResponse.
''' </summary>
Public Class HistoryAttachmentResult
    Public Property Request As HistoryAttachment
    Public Property Response As HistoryAttachment
    Public Property PFDataResponse As PFDataResponse

End Class
