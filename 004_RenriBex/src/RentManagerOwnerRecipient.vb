' Models a property owner's contact as a mail recipient with an address. ExternalRecipientID
' exposes OwnerID as text, and equality and hashing rely only on RecipientID, so duplicate owners
' collapse in sets and dictionaries.
Imports Alvinex.Core.Models.SendMail

Public Class RentManagerOwnerRecipient
    Inherits RecipientWithAddress
    Implements IMailRecipient

    Public Property OwnerID As Integer
    Public Property Owner As String
    Public Property PropertyID As Integer
    Public Property ContactID As Integer
    Public Property ContactTypeID As Integer
    Public Property ContactType As String

    ''' <summary>
    ''' Returns OwnerID converted to text. Text that does not parse as an integer leaves OwnerID
    ''' unchanged, so "abc" is ignored and "42" stores 42.
    ''' </summary>
    Public Overrides Property ExternalRecipientID As String Implements IMailRecipient.ExternalRecipientID
        Get
            Return OwnerID
        End Get
        Set(value As String)
            Dim parsedValue As Integer
            If Integer.TryParse(value, parsedValue) Then
                OwnerID = parsedValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any non-owner object, or Nothing, becomes Nothing through TryCast, and the typed overload
    ''' then returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, RentManagerOwnerRecipient))
    End Function

    Public Overloads Function Equals(other As RentManagerOwnerRecipient) As Boolean
        Return other IsNot Nothing AndAlso RecipientID = other.RecipientID
    End Function

    ''' <summary>
    ''' Hashes the same RecipientID that Equals compares, so equal recipients share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode()
    End Function
End Class
