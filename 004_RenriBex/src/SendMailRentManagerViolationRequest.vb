' Carries the settings for a mail send over Rent Manager violations. It matches the tenant request
' field for field except for its recipient type and an added RecipientIds list of
' LetterRecipientInfo entries. It holds data only.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailRentManagerViolationRequest
    Inherits SendMailRequestBase

    Public Property Recipients As List(Of RentManagerViolationRecipient)
    ''' <summary>
    ''' RecipientIds is a separate list from Recipients; this class does not keep the two in step or
    ''' check that they match.
    ''' </summary>
    Public Property RecipientIds As List(Of LetterRecipientInfo)

#Region "LetterParts"
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)
#End Region

#Region "ChargeOwner"
    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal
    Public Property ChargeOwnerCostAmountMarkup As Decimal
    Public Property ChargeOwnerCostPercentMarkup As Decimal
#End Region

#Region "ChargeResident"
    Public Property ChargeResident As Boolean
    Public Property ChargeResidentAmount As Decimal

#End Region

    Public Property AttachAffidavit As Boolean
    Public Property AttachLetter As Boolean

#Region "HistoryCreation"
    Public Property HistoryCategoryID As Integer
#End Region

#Region "Contact Info"
    Public Property UseContacts As Boolean
    Public Property UseContactAddress As Boolean
    ''' <summary>
    ''' ContactType is an Integer like the keys of ContactTypeAddonFactory; no conversion to an
    ''' add-on happens in this class.
    ''' </summary>
    Public Property ContactType As Integer
    Public Property ContactTypeText As String
#End Region

End Class
