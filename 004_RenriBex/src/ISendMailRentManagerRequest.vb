' Send request with the same recipient and letter members as the other send requests. It adds
' settings for charging the owner and the resident, for attaching an affidavit or the letter, a
' history category ID, and choices for using contacts and their addresses.
Imports Alvinex.Core.Models
Imports System.ComponentModel.DataAnnotations

Public Interface ISendMailRentManagerRequest(Of TRecipient As IMailRecipient)
    Inherits Alvinex.Core.Models.SendMail.ISendMailRequest

    Property Recipients() As List(Of TRecipient)
    Property LetterOption() As Alvinex.Core.Models.MailFuze.LetterOptions
    Property LetterTemplateText() As String
    Property LetterParts() As IEnumerable(Of Alvinex.Core.Models.MailFuze.LetterPart)

    ''' <summary>
    ''' Owner charging has a method, a flat amount, a cost-amount markup and a cost-percent markup,
    ''' all set independently.
    ''' </summary>
    Property ChargeOwner() As Boolean
    Property ChargeOwnerIsAutomatic() As Boolean
    Property ChargeOwnerMethod() As Alvinex.Core.Models.MailFuze.ChargeOwnerMethod
    Property ChargeOwnerAmount() As Decimal
    Property ChargeOwnerCostAmountMarkup() As Decimal
    Property ChargeOwnerCostPercentMarkup() As Decimal
    Property ChargeResident() As Boolean
    Property ChargeResidentAmount() As Decimal

    Property AttachAffidavit() As Boolean
    Property AttachLetter() As Boolean
    Property HistoryCategoryID() As Integer

    Property UseContacts() As Boolean
    Property UseContactAddress() As Boolean
    ''' <summary>
    ''' The contact type is carried both as an integer and as text.
    ''' </summary>
    Property ContactType() As Integer
    Property ContactTypeText() As String

End Interface
