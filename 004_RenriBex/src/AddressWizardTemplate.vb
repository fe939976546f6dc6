Imports System.Text.Json.Serialization


Public Class AddressWizardTemplate

    Public Property ID As Guid
    Public Property UserID As String 'ID/GUID from IdentityUserServer Auth DB
    Public Property CreatedBy As String 'UserName from IdentityUserServer Auth DB
    Public Property ClientID As Integer
    Public Property ClientName As String
    Public Property Name As String
    Public Property Description As String
    ''' <summary>
    ''' Serialized as the member name rather than its number, so renaming an
    ''' AddressWizardPageOption member stops saved JSON from reading back.
    ''' </summary>
    <JsonConverter(GetType(JsonStringEnumConverter))>
    Public Property PageOption As AddressWizardPageOption
    Public Property PageOptionNumPages As Integer
    Public Property CreatedOn As Date
    Public Property IsActive As Boolean
    Public Property Thumbnail As Byte() 'Image Data
    Public Property Markers As IList(Of AddressWizardTemplateMarker)

End Class

Public Enum AddressWizardMarkerType
    ''' Marker that recognizes which page of the OCR results contained the marker
    Page = 1
    ''' Marker that recognizes where a section starts and stops in the OCR results.
    ''' A section would be considered the Address
    Address = 2
    ''' Marker that recognizes where the Cost Code is printed on the page for each address
    CostCode = 3
    ''' Marker that recognizes which address belongs to the Fuze Entity
    ReturnAddress = 4
End Enum

''' <summary>
''' No member has value 0, so a template whose PageOption is never set holds 0, which matches
''' neither option.
''' </summary>
Public Enum AddressWizardPageOption
    PageMarker = 1
    FixedPageNum = 2
End Enum
