' Describes a recipient tied to an owner, property, unit and tenant, holding numeric IDs next to
' display names. The inherited string ExternalRecipientID is stored in TenantID. Its hash code
' comes from RecipientID alone.
Imports System.ComponentModel.DataAnnotations
Public Class RentManagerEvictionRecipient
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
    Public Property Unit As String
    Public Property TenantID As Integer
    Public Property AlternateEntityID As Integer


    Public Overrides Property ExternalRecipientID As String
        Get
            ' The Integer is converted to its decimal string, so an unset TenantID reads back as
            ' "0".
            Return TenantID
        End Get
        Set(value As String)
            Dim entityID As Integer
            ' Text that does not parse as an Integer, such as "abc", an empty string or a value
            ' beyond Integer range, is ignored and leaves TenantID as it was; "42" sets it to 42.
            If Integer.TryParse(value, entityID) Then
                TenantID = entityID
            End If
        End Set
    End Property


    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, RentManagerEvictionRecipient))
    End Function

    Public Overloads Function Equals(other As RentManagerViolationRecipient) As Boolean
        Return other IsNot Nothing AndAlso
               RecipientID = other.RecipientID
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Matches the base class so hashed collections group instances by RecipientID.
        Return RecipientID.GetHashCode
    End Function
End Class
