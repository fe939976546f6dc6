' Models a vendor's contact as a mail recipient with an address, carrying owner, property, unit
' and contact type details. ExternalRecipientID maps to VendorID rather than OwnerID. Equality and
' hashing use only RecipientID, so two vendor records with the same recipient match even if other
' fields differ.
Imports Alvinex.Core.Models.SendMail

Public Class RentManagerVendorRecipient
    Inherits RecipientWithAddress
    Implements IMailRecipient

    Public Property OwnerID As Integer
    Public Property Owner As String
    Public Property PropertyID As Integer
    Public Property [Property] As String
    Public Property ContactID As Integer
    Public Property ContactTypeID As Integer
    Public Property ContactType As String
    Public Property UnitID As Integer
    Public Property VendorID As Integer

    ''' <summary>
    ''' Returns VendorID as text. A write only sticks when the text parses as an integer; otherwise
    ''' VendorID keeps its previous value.
    ''' </summary>
    Public Overrides Property ExternalRecipientID As String Implements IMailRecipient.ExternalRecipientID
        Get
            Return VendorID
        End Get
        Set(value As String)
            Dim parsedValue As Integer
            If Integer.TryParse(value, parsedValue) Then
                VendorID = parsedValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Objects of other types, or Nothing, are turned into Nothing by TryCast and compare as not
    ''' equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, RentManagerVendorRecipient))
    End Function

    Public Overloads Function Equals(other As RentManagerVendorRecipient) As Boolean
        Return other IsNot Nothing AndAlso RecipientID = other.RecipientID
    End Function

    ''' <summary>
    ''' Matches Equals by hashing RecipientID alone, so hash-based collections treat equal vendors
    ''' as one key.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode()
    End Function
End Class
