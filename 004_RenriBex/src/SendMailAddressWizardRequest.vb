' Request that carries a list of recipients of any IMailRecipient type. It also holds the letter
' option, the template text and the letter parts, and it inherits the shared request members.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailAddressWizardRequest(Of TRecipient As IMailRecipient)
    Inherits SendMailRequestBase
    Implements ISendMailAddressWizardRequest(Of TRecipient)

    ''' <summary>
    ''' Stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Recipients As List(Of TRecipient) Implements ISendMailAddressWizardRequest(Of TRecipient).Recipients
    Public Property LetterOption As LetterOptions Implements ISendMailAddressWizardRequest(Of TRecipient).LetterOption
    Public Property LetterTemplateText As String Implements ISendMailAddressWizardRequest(Of TRecipient).LetterTemplateText
    Public Property LetterParts As IEnumerable(Of LetterPart) Implements ISendMailAddressWizardRequest(Of TRecipient).LetterParts

End Class
