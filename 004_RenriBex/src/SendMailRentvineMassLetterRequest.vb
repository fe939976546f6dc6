' Carries everything needed to send a mass letter to a batch: the recipients, letter options,
' template text and parts, whether to attach the letter, cost estimates per batch, the selected
' tags and the batch ID.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

''' <summary>
''' The recipient type only has to expose an address, so any address-bearing recipient, such as the
''' mass-letter recipient, can fill the list.
''' </summary>
Public Class SendMailRentvineMassLetterRequest(Of TRecipient As IRecipientWithAddress)
    Inherits SendMailRequestBase
    Implements ISendMailRentvineMassLetterRequest(Of TRecipient)

    Public Property Recipients As List(Of TRecipient) Implements ISendMailRentvineMassLetterRequest(Of TRecipient).Recipients
    Public Property LetterOption As LetterOptions Implements ISendMailRentvineMassLetterRequest(Of TRecipient).LetterOption
    ''' <summary>
    ''' LetterTemplateText holds the template as a single string, and LetterParts holds the letter
    ''' as a sequence of parts.
    ''' </summary>
    Public Property LetterTemplateText As [String] Implements ISendMailRentvineMassLetterRequest(Of TRecipient).LetterTemplateText
    Public Property LetterParts As IEnumerable(Of LetterPart) Implements ISendMailRentvineMassLetterRequest(Of TRecipient).LetterParts
    Public Property AttachLetter As Boolean Implements ISendMailRentvineMassLetterRequest(Of TRecipient).AttachLetter
    Public Property BatchEstimates As List(Of EstimateResponse) Implements ISendMailRentvineMassLetterRequest(Of TRecipient).BatchEstimates
    Public Property SelectedTags As List(Of String) Implements ISendMailRentvineMassLetterRequest(Of TRecipient).SelectedTags
    Public Property BatchId As Integer Implements ISendMailRentvineMassLetterRequest(Of TRecipient).BatchId
End Class
