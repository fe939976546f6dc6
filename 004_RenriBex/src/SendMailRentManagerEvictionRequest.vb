' Gathers the inputs for an eviction mail send as plain auto-properties on top of
' SendMailRequestBase: recipients, letter content, owner and resident charges, attachments,
' history category and contact selection.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailRentManagerEvictionRequest
	Inherits SendMailRequestBase

    Public Property Recipients As List(Of RentManagerEvictionRecipient)
    ''' <summary>
    ''' This is a second list beside Recipients, and nothing here links the two, so how they pair up
    ''' rests on whoever fills them.
    ''' </summary>
    Public Property RecipientIds As List(Of LetterRecipientInfo)
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)
    ''' <summary>
    ''' Booleans default to False and decimals to zero, so an unset request has charging off and all
    ''' amounts at zero.
    ''' </summary>
    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal
    Public Property ChargeOwnerCostAmountMarkup As Decimal
    Public Property ChargeOwnerCostPercentMarkup As Decimal
    Public Property ChargeResident As Boolean
    Public Property ChargeResidentAmount As Decimal
    Public Property AttachAffidavit As Boolean
    Public Property AttachLetter As Boolean
    Public Property HistoryCategoryID As Integer
    Public Property UseContacts As Boolean
    Public Property UseContactAddress As Boolean
    Public Property ContactType As Integer
    Public Property ContactTypeText As String
End Class
