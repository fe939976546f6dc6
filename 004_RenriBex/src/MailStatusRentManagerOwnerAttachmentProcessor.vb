''' <summary>
''' Writes Rent Manager owner history notes for mail attachments. Process looks up the gateway by
''' the Source value and holds it as Owners, so those two must be changed together. It hands the
''' gateway the inherited blob service, REST URL, API token and the attachments, and returns its
''' result list unchanged.
''' </summary>
Public Class MailStatusRentManagerOwnerAttachmentProcessor(Of T As IMailStatusResult) : Inherits MailStatusRentManagerAttachmentBase(Of T)
    Public Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property Source As SendMail.SendMailSource
        Get
            Return SendMail.SendMailSource.RentManagerOwner
        End Get
    End Property

    Protected Overrides Async Function Process(historyAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        Dim owners As Owners = GatewayFactory.GetGateway(Source)
        Return Await owners.AddOwnerHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, historyAttachments)
    End Function
End Class
