''' <summary>
''' Extends the received-response payload with a list of documents, initialised to an empty list so
''' callers can add to it without a null check. Each DocumentPayload carries an ID, a type (Invoice
''' is 0, Receipt is 1) and a confidence. It also holds lookup results shared by both types, such as
''' vendor, property, unit, terms, tax, PO number and other charges. Type-specific fields sit in
''' separate InvoicePayload and ReceiptPayload slots. The shown code does not tie which slot is
''' filled to DocumentType. Each of those two payloads pairs its own lookup results with a DataTable
''' and a separate confidence for that table.
''' </summary>
Public Class PopDocPayload
    Inherits RenriBex.Services.PopDoc.Models.Infrrd.ResumeStep.ResponseReceivedPayload

    Public Property Documents As IList(Of DocumentPayload) = New List(Of DocumentPayload)()

    Public Enum DocumentType
        Invoice = 0
        Receipt = 1
    End Enum

    Public Class DocumentPayload
        Sub New(DocumentID As String, DocumentType As DocumentType)
            Me.DocumentID = DocumentID
            Me.DocumentType = DocumentType
        End Sub

        Public Property DocumentID As String
        Public Property DocumentType As DocumentType
        Public Property Confidence As Double

        Public Property VendorResult As PopDocLookupResult
        Public Property PropertyResult As PopDocLookupResult
        Public Property UnitResult As PopDocLookupResult

        Public Property TermsResult As PopDocLookupResult
        Public Property TaxResult As PopDocLookupResult
        Public Property PONumberResult As PopDocLookupResult
        Public Property OtherChargesResult As PopDocLookupResult

        Public Property InvoicePayload As InvoicePayload
        Public Property ReceiptPayload As ReceiptPayload
    End Class

    Public Class InvoicePayload
        Public Property TotalAmountResult As PopDocLookupResult
        Public Property InvoiceCommentResult As PopDocLookupResult
        Public Property AccountNumberResult As PopDocLookupResult
        Public Property FreightChargesResult As PopDocLookupResult
        Public Property InvoiceDateResult As PopDocLookupResult
        Public Property DueDateResult As PopDocLookupResult

        Public Property TableConfidence As Double
        Public Property Table As DataTable
    End Class

    Public Class ReceiptPayload
        Public Property TransactionAmountResult As PopDocLookupResult
        Public Property TransactionDateResult As PopDocLookupResult
        Public Property CreditCardNumberResult As PopDocLookupResult
        Public Property ReferenceNumberResult As PopDocLookupResult
        Public Property TransactionCommentResult As PopDocLookupResult

        Public Property TableConfidence As Double
        Public Property Table As DataTable
    End Class
End Class
