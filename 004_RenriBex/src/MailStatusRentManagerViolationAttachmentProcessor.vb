''' <summary>
''' Writes Rent Manager violation history notes for mail attachments. Unlike the owner, prospect,
''' tenant and vendor processors, it derives from
''' MailStatusRentManagerAttachmentForAlternateEntityID. Process gets the Violations gateway for
''' Source and gives it the inherited blob service, REST URL, API token and attachments. It returns
''' the gateway's result list as produced.
''' </summary>
Public Class MailStatusRentManagerViolationAttachmentProcessor(Of T As IMailStatusResult) : Inherits MailStatusRentManagerAttachmentForAlternateEntityID(Of T)
    Public Sub New(blobService As Alvinex.Core.BlobStorage.IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property Source As SendMail.SendMailSource
        Get
            Return SendMail.SendMailSource.RentManagerViolation
        End Get
    End Property

    Protected Overrides Async Function Process(historyAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        Dim violations As Violations = GatewayFactory.GetGateway(Source)
        Return Await violations.AddViolationHistoryNotes(BlobService, RentManagerRestURL, RentManagerApiToken, historyAttachments)
    End Function
End Class
