' Address wizard send request that adds four members to the base send request: recipients of a
' type bound to IMailRecipient, a letter option, template text and letter parts.
Imports Alvinex.Core.Models
Imports System.ComponentModel.DataAnnotations

Public Interface ISendMailAddressWizardRequest(Of TRecipient As IMailRecipient)
    Inherits Alvinex.Core.Models.SendMail.ISendMailRequest

    Property Recipients() As List(Of TRecipient)
    Property LetterOption() As Alvinex.Core.Models.MailFuze.LetterOptions
    Property LetterTemplateText() As String
    Property LetterParts() As IEnumerable(Of Alvinex.Core.Models.MailFuze.LetterPart)
End Interface
