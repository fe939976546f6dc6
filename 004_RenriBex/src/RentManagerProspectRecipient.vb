' Describes a prospective recipient linked to an owner, property, contact and unit. The inherited
' string ExternalRecipientID is stored in ProspectID. Equality and hashing use RecipientID only,
' and objects of any other type never compare equal.
Imports System.ComponentModel.DataAnnotations
Public Class RentManagerProspectRecipient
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

    Public Property ProspectID As Integer

    Public Overrides Property ExternalRecipientID As String
        Get
            ' The Integer is returned as its decimal string, for example 0 becomes "0".
            Return ProspectID
        End Get
        Set(value As String)
            Dim entityID As Integer
            ' A value that fails to parse as an Integer is dropped silently and ProspectID keeps
            ' its previous value.
            If Integer.TryParse(value, entityID) Then
                ProspectID = entityID
            End If
        End Set
    End Property


    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast gives Nothing for other recipient classes, so they are unequal even when they
        ' carry the same RecipientID.
        Return Equals(TryCast(obj, RentManagerProspectRecipient))
    End Function

    Public Overloads Function Equals(other As RentManagerProspectRecipient) As Boolean
        Return other IsNot Nothing AndAlso
               RecipientID = other.RecipientID
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode
    End Function
End Class
