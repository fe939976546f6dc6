''' <summary>
''' Holds the outcome of sending mail to a single TMailRecipient: a success flag, the raw API
''' response text, messages, the mail response, and the owner and Alvinex invoices and bills.
''' </summary>
Public Class SendMailResult(Of TMailRecipient As IMailRecipient)
    Public Property IsSuccess As Boolean
    Public Property ApiResponse As String

    Public Property ItemMessage As String
    Public Property ConclusionMessage As String
    Public Property MailResponse As Mail.MailResponse

    Public Property OwnerInvoice As Invoice
    Public Property OwnerBill As Bill
    Public Property AlvinexInvoice As Invoice
    Public Property AlvinexBill As Bill
    Public Property Recipient As TMailRecipient
End Class
