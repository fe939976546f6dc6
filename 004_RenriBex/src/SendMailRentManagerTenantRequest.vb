' Carries the settings for a mail send to Rent Manager tenants. It adds to SendMailRequestBase the
' recipients, letter content choices, owner and resident charge options, attachment flags, a
' history category and contact handling. It holds data only, and no member checks or combines the
' values.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailRentManagerTenantRequest
    Inherits SendMailRequestBase

    Public Property Recipients As List(Of RentManagerTenantRecipient)

#Region "LetterParts"
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)
#End Region

#Region "ChargeOwner"
    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    ''' <summary>
    ''' The amount and both markups are Decimal, so money values keep exact base-10 digits without
    ''' floating-point rounding.
    ''' </summary>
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
    ''' ContactType is an Integer, the same kind of key that
    ''' ContactTypeAddonFactory.GetContactTypeAddon accepts; ContactTypeText is stored separately
    ''' and is not derived from it here.
    ''' </summary>
    Public Property ContactType As Integer
    Public Property ContactTypeText As String
#End Region

End Class
