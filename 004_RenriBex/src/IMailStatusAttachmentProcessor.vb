''' <summary>
''' Processes attachments for integer-keyed mail status results, given send results, a transaction
''' id and API result values.
''' </summary>
Public Interface IMailStatusAttachmentProcessor(Of T As IMailStatusResult)

    Function Process(returnReceiptResults As IDictionary(Of Integer, T), results As List(Of SendMailResult(Of T)), transactionId As Guid, apiResultFailureValue As String, apiResultSuccessValue As String, attachmentName As String) As Task


End Interface
