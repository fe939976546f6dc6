''' <summary>
''' Writes Rent Manager tenant history notes for mail attachments. Process looks up the gateway by
''' Source and holds it as Tenants, so keep the two in step. It forwards the blob service, REST URL
''' and API token held by the base class, plus the attachment list, and returns the gateway's
''' results directly.
''' </summary>
Public Class MailStatusRentManagerTenantAttachmentProcessor(Of T As IMailStatusResult) : Inherits MailStatusRentManagerAttachmentBase(Of T)
    Public Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property Source As SendMail.SendMailSource
        Get
            Return SendMail.SendMailSource.RentManagerTenant
        End Get
    End Property
    Protected Overrides Async Function Process(historyAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        Dim tenants As Tenants = GatewayFactory.GetGateway(Source)
        Return Await tenants.AddTenantHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, historyAttachments)
    End Function
End Class
