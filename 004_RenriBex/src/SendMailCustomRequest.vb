' Holds the inputs for a mail send with a caller-chosen recipient type, adding recipients, letter
' option, template text and letter parts to the shared SendMailRequestBase fields.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

''' <summary>
''' Recipients must implement IRecipientWithAddress.
''' </summary>
Public Class SendMailCustomRequest(Of TRecipient As IRecipientWithAddress)
	Inherits SendMailRequestBase
	Implements ISendMailCustomRequest(Of TRecipient)

    Public Property Recipients As List(Of TRecipient) Implements ISendMailCustomRequest(Of TRecipient).Recipients
    Public Property LetterOption As LetterOptions Implements ISendMailCustomRequest(Of TRecipient).LetterOption
    Public Property LetterTemplateText As String Implements ISendMailCustomRequest(Of TRecipient).LetterTemplateText
    Public Property LetterParts As IEnumerable(Of LetterPart) Implements ISendMailCustomRequest(Of TRecipient).LetterParts

End Class
