''' <summary>
''' Mail-status attachment processor for evictions, built on the alternate-entity-ID base. It
''' reports RentManagerEviction as its source and hands history attachments to the gateway the
''' factory returns for that source, which adds eviction history notes using the base's blob
''' service, URL and token.
''' </summary>
Public Class MailStatusRentManagerEvictionAttachmentProcessor(Of T As IMailStatusResult)
    Inherits MailStatusRentManagerAttachmentForAlternateEntityID(Of T)

    Public Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property Source As SendMail.SendMailSource
        Get
            Return SendMail.SendMailSource.RentManagerEviction
        End Get
    End Property

    Protected Overrides Async Function Process(historyAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        ' DirectCast raises InvalidCastException if the gateway returned for this source is not an
        ' Evictions instance.
        Dim attachResults As IList(Of HistoryAttachmentResult) =
            Await DirectCast(GatewayFactory.GetGateway(Source), Evictions).AddEvictionHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken,
                                                                                                 historyAttachments)
        Return attachResults
    End Function
End Class
