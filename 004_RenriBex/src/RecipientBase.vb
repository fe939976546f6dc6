' Holds a mail recipient's name, address, cost code and IDs, with a Guid assigned when each
' instance is built. Equality and hash code both use RecipientID alone, so two recipients with the
' same name and address stay distinct unless they share that ID. The two full-name properties pass
' FirstName and LastName to FullNameFormatter and are left out of JSON.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Public Class RecipientBase
    Implements IMailRecipient

    Public Overridable Property FirstName As String Implements IMailRecipient.FirstName
    Public Overridable Property LastName As String Implements IMailRecipient.LastName
    Public Overridable Property Street As String Implements IMailRecipient.Street
    Public Overridable Property State As String Implements IMailRecipient.State
    Public Overridable Property Zip As String Implements IMailRecipient.Zip
    ''' <summary>
    ''' Each new instance gets a fresh Guid; since equality and hashing depend on it, changing it
    ''' while the object is a dictionary key or in a hash set would make it unfindable.
    ''' </summary>
    Public Property RecipientID As Guid = Guid.NewGuid() Implements IMailRecipient.RecipientID
    Public Overridable Property ExternalRecipientID As String Implements IMailRecipient.ExternalRecipientID

    Public Property CostCode As String Implements IMailRecipient.CostCode

    <JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithComma As String Implements IMailRecipient.FullNameWithComma
        Get
            Return FullNameFormatter.FullNameWithComma(FirstName, LastName)
        End Get
    End Property

    <JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithSpace() As String Implements IMailRecipient.FullNameWithSpace
        Get
            Return FullNameFormatter.FullNameWithSpace(FirstName, LastName)
        End Get
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast yields Nothing for any object that is not an IMailRecipient, so the overload
        ' below returns False for it.
        Return Equals(TryCast(obj, IMailRecipient))
    End Function

    Public Overloads Function Equals(other As IMailRecipient) As Boolean
        Return other IsNot Nothing AndAlso
               RecipientID = other.RecipientID
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode
    End Function

    Public Overrides Function ToString() As String
        ' Doubled braces emit literal braces, giving text like the type name, then {"RecipientID":
        ' <guid>, "FullName": "<formatted name>"}.
        Return $"{MyBase.ToString}: {{""RecipientID"": {RecipientID}, ""FullName"": ""{FullNameWithComma}""}}"
    End Function

End Class
