' Gathers the inputs for a prospect mail send as auto-properties over SendMailRequestBase,
' covering recipients, letter content, owner charge settings, a resident amount, attachments,
' history category and contact selection.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailRentManagerProspectRequest
	Inherits SendMailRequestBase

    ''' <summary>
    ''' This starts as Nothing until assigned, since auto-properties get no initial list.
    ''' </summary>
    Public Property Recipients As List(Of RentManagerProspectRecipient)
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)
    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal
    Public Property ChargeOwnerCostAmountMarkup As Decimal
    Public Property ChargeOwnerCostPercentMarkup As Decimal
    ''' <summary>
    ''' The amount stands without a paired ChargeResident flag in this type.
    ''' </summary>
    Public Property ChargeResidentAmount As Decimal
    Public Property AttachAffidavit As Boolean
    Public Property AttachLetter As Boolean
    Public Property HistoryCategoryID As Integer
    Public Property UseContacts As Boolean
    Public Property UseContactAddress As Boolean
    Public Property ContactType As Integer
    Public Property ContactTypeText As String
End Class
