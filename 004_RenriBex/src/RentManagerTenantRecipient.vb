''' <summary>
''' Represents a tenant as a mail recipient with an address, carrying its owner, property, unit and
''' contact identifiers and names, and exposing TenantID as the external recipient ID in text form.
''' </summary>
Public Class RentManagerTenantRecipient
    Inherits RecipientWithAddress
    Implements IMailRecipient


    Public Sub New()
    End Sub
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

    Public Overrides Property ExternalRecipientID As String
        Get
            Return CStr(TenantID)
        End Get
        Set(value As String)
            Dim result As Integer

            ' Text that is not an integer, such as "abc", leaves TenantID unchanged instead of
            ' throwing, while "42" sets it to 42.
            If Integer.TryParse(value, result) Then
                TenantID = result
            End If
        End Set
    End Property
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Objects of any other type become Nothing here, so the comparison returns False.
        Return Equals(TryCast(obj, RentManagerTenantRecipient))
    End Function


    Public Overloads Function Equals(other As RentManagerTenantRecipient) As Boolean
        Return other IsNot Nothing AndAlso RecipientID = other.RecipientID
    End Function


    ''' <summary>
    ''' Hashes the same RecipientID that Equals compares, so equal instances hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode()
    End Function
End Class
