' Per-recipient mail status on top of the recipient fields. It holds the source, a preparation
' result carrying a Uri, a note-attachment result, the job status and a history category. Source
' and AlternateEntityID are nullable, so either may be unset.
Imports Alvinex.Core.Models

Public Interface IMailStatusResult
    Inherits IMailRecipient

    Property Source() As SendMail.SendMailSource?
    Property PreparationResult() As PFResult(Of Uri)
    Property AttachNotesResult() As PFResult
    Property JobStatus() As JobStatusRequest
    Property MailingHistoryCategoryID() As Integer
    Property AlternateEntityID() As Integer?

End Interface
