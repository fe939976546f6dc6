' Extends the basic send-mail request with a typed recipient list and the letter content: option,
' template text, attach flag and parts.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Interface ISendMailManageAmericaRequest(Of TRecipient As IMailRecipient)
    Inherits ISendMailRequest
    Property Recipients As List(Of TRecipient)

    Property LetterOption As LetterOptions
    Property LetterTemplateText As String
    Property AttachLetter As Boolean
    Property LetterParts As IEnumerable(Of LetterPart)
End Interface
