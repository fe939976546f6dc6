' Validator whose result wraps a list of per-recipient send results.
Imports Alvinex.Core.Models
Public Interface ISendMailValidator(Of TMailRecipient As IMailRecipient)
    Function Validate() As PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))
End Interface
