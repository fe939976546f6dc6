' Request data holders for sending mail, each extending SendMailRequestBase with a recipient list,
' letter content settings and an attach-letter flag. The generic request exposes its letter
' members through ISendMailManageAmericaRequest and adds batch estimates and a batch id. The two
' other requests carry identical charge, affidavit, history and contact settings and differ only
' in recipient element type. None of them holds behaviour; callers fill and read the properties.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.SendMail

''' <summary>
''' TRecipient must implement IRecipientWithAddress, so the same class serves any such recipient
''' type, and code holding the interface reference sees the five implemented members typed to it.
''' </summary>
Public Class SendMailManageAmericaDccRequest(Of TRecipient As IRecipientWithAddress)
    Inherits SendMailRequestBase
    Implements ISendMailManageAmericaRequest(Of TRecipient)

    Public Property Recipients As List(Of TRecipient) Implements ISendMailManageAmericaRequest(Of TRecipient).Recipients
    Public Property LetterOption As LetterOptions Implements ISendMailManageAmericaRequest(Of TRecipient).LetterOption
    Public Property LetterTemplateText As String Implements ISendMailManageAmericaRequest(Of TRecipient).LetterTemplateText
    Public Property LetterParts As IEnumerable(Of LetterPart) Implements ISendMailManageAmericaRequest(Of TRecipient).LetterParts
    Public Property AttachLetter As Boolean Implements ISendMailManageAmericaRequest(Of TRecipient).AttachLetter
    ''' <summary>
    ''' BatchEstimates and BatchId belong to no interface, so code that reaches this request only
    ''' through ISendMailManageAmericaRequest cannot read or set them.
    ''' </summary>
    Public Property BatchEstimates As List(Of EstimateResponse)
    Public Property BatchId As Integer
End Class
Public Class SendMailRentManagerOwnerRequest
    Inherits SendMailRequestBase
    Public Property Recipients As List(Of RentManagerOwnerRecipient)
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)

    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal
    Public Property ChargeOwnerCostAmountMarkup As Decimal
    Public Property ChargeOwnerCostPercentMarkup As Decimal
    Public Property ChargeResidentAmount As Decimal

    Public Property AttachAffidavit As Boolean
    Public Property AttachLetter As Boolean

    Public Property HistoryCategoryID As Integer
    Public Property UseContacts As Boolean
    Public Property UseContactAddress As Boolean
    Public Property ContactType As Integer
    Public Property ContactTypeText As String

End Class

Public Class SendMailRentManagerVendorRequest
    Inherits SendMailRequestBase
    ''' <summary>
    ''' The member set matches SendMailRentManagerOwnerRequest apart from the recipient type, but no
    ''' shared interface or base declares these members, so a change to one class does not carry
    ''' over to the other.
    ''' </summary>
    Public Property Recipients As List(Of RentManagerVendorRecipient)
    Public Property LetterOption As LetterOptions
    Public Property LetterTemplateText As String
    Public Property LetterParts As IEnumerable(Of LetterPart)

    Public Property ChargeOwner As Boolean
    Public Property ChargeOwnerMethod As ChargeOwnerMethod
    Public Property ChargeOwnerAmount As Decimal
    Public Property ChargeOwnerCostAmountMarkup As Decimal
    Public Property ChargeOwnerCostPercentMarkup As Decimal
    Public Property ChargeResidentAmount As Decimal

    Public Property AttachAffidavit As Boolean
    Public Property AttachLetter As Boolean

    Public Property HistoryCategoryID As Integer
    Public Property UseContacts As Boolean
    Public Property UseContactAddress As Boolean
    Public Property ContactType As Integer
    Public Property ContactTypeText As String

End Class
