''' <summary>
''' Writes Rent Manager vendor history notes for mail attachments. Process resolves the gateway
''' through Source and stores it in a variable of type Vendor, so that type and Source must agree.
''' It passes the inherited blob service, REST URL, token and attachments to AddVendorHistoryNotes
''' and returns its results unchanged.
''' </summary>
Public Class MailStatusRentManagerVendorAttachmentProcessor(Of T As IMailStatusResult) : Inherits MailStatusRentManagerAttachmentBase(Of T)
    Public Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property Source As SendMail.SendMailSource
        Get
            Return SendMail.SendMailSource.RentManagerVendor
        End Get
    End Property
    Protected Overrides Async Function Process(historyAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        Dim vendors As Vendor = GatewayFactory.GetGateway(Source)
        Return Await vendors.AddVendorHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, historyAttachments)
    End Function
End Class
