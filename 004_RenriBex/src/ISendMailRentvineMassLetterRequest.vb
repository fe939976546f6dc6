' Extends the send-mail request with a typed recipient list and letter content. It also carries
' batch data: a list of estimate responses, the selected tags and a batch identifier.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.SendMail
Imports Alvinex.Core.Models.MailFuze

Public Interface ISendMailRentvineMassLetterRequest(Of TRecipient As IMailRecipient)
    Inherits ISendMailRequest
    Property Recipients As List(Of TRecipient)

    Property LetterOption As LetterOptions
    Property LetterTemplateText As String
    Property AttachLetter As Boolean
    Property LetterParts As IEnumerable(Of LetterPart)

    Property BatchEstimates As List(Of EstimateResponse)
    Property SelectedTags As List(Of String)
    Property BatchId As Integer
End Interface
