' Provides a generic request that implements ISendMailRentManagerRequest, so code typed to the
' interface reads and writes the same auto-property storage as code typed to the class. It pairs a
' recipient list of any IMailRecipient type with letter content, owner and resident charge
' settings, attachment flags, a history category and contact selection, on top of
' SendMailRequestBase. Values are only stored, and no member validates or links them.
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

Public Class SendMailRentManagerRequest(Of TRecipient As IMailRecipient)
	Inherits SendMailRequestBase
	Implements ISendMailRentManagerRequest(Of TRecipient)

    ''' <summary>
    ''' This is Nothing until a list is assigned, and adding to it before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Property Recipients As List(Of TRecipient) Implements ISendMailRentManagerRequest(Of TRecipient).Recipients
    Public Property LetterOption As LetterOptions Implements ISendMailRentManagerRequest(Of TRecipient).LetterOption
    Public Property LetterTemplateText As String Implements ISendMailRentManagerRequest(Of TRecipient).LetterTemplateText
    Public Property LetterParts As IEnumerable(Of LetterPart) Implements ISendMailRentManagerRequest(Of TRecipient).LetterParts
    Public Property ChargeOwner As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwner
    ''' <summary>
    ''' Of the shown request types, only this one carries ChargeOwnerIsAutomatic alongside the
    ''' manual owner charge fields.
    ''' </summary>
    Public Property ChargeOwnerIsAutomatic As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwnerIsAutomatic
    Public Property ChargeOwnerMethod As ChargeOwnerMethod Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwnerAmount
    Public Property ChargeOwnerCostAmountMarkup As Decimal Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwnerCostAmountMarkup
    Public Property ChargeOwnerCostPercentMarkup As Decimal Implements ISendMailRentManagerRequest(Of TRecipient).ChargeOwnerCostPercentMarkup
    Public Property ChargeResident As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).ChargeResident
    Public Property ChargeResidentAmount As Decimal Implements ISendMailRentManagerRequest(Of TRecipient).ChargeResidentAmount
    Public Property AttachAffidavit As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).AttachAffidavit
    Public Property AttachLetter As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).AttachLetter
    Public Property HistoryCategoryID As Integer Implements ISendMailRentManagerRequest(Of TRecipient).HistoryCategoryID
    Public Property UseContacts As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).UseContacts
    Public Property UseContactAddress As Boolean Implements ISendMailRentManagerRequest(Of TRecipient).UseContactAddress
    ''' <summary>
    ''' ContactType and ContactTypeText are set independently, so keeping the number and its text in
    ''' step is up to the caller.
    ''' </summary>
    Public Property ContactType As Integer Implements ISendMailRentManagerRequest(Of TRecipient).ContactType
    Public Property ContactTypeText As String Implements ISendMailRentManagerRequest(Of TRecipient).ContactTypeText
End Class
