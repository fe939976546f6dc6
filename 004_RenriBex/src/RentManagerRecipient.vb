' Recipient holding owner, property, contact and unit details through IRentManagerRecipient. It
' also carries a LetterRecipientInfo object, which the constructor creates.
Imports System.ComponentModel.DataAnnotations

Public Class RentManagerRecipient
    Inherits RecipientWithAddress
    Implements IRentManagerRecipient

    Public Sub New()
        ' Creating RecipientInfo here means callers can set its members right after construction
        ' without first checking it for Nothing.
        RecipientInfo = New LetterRecipientInfo()
    End Sub


    Public Property OwnerID As Integer Implements IRentManagerRecipient.OwnerID
    Public Property Owner As String Implements IRentManagerRecipient.Owner
    Public Property PropertyID As Integer Implements IRentManagerRecipient.PropertyID
    Public Property [Property] As String Implements IRentManagerRecipient.Property
    Public Property ContactID As Integer Implements IRentManagerRecipient.ContactID
    Public Property ContactTypeID As Integer Implements IRentManagerRecipient.ContactTypeID
    Public Property ContactType As String Implements IRentManagerRecipient.ContactType
    Public Property UnitID As Integer Implements IRentManagerRecipient.UnitID
    Public Property Unit As String Implements IRentManagerRecipient.Unit
    ''' <summary>
    ''' The setter is public, so a caller can still replace this object or set it to Nothing after
    ''' construction.
    ''' </summary>
    Public Property RecipientInfo As LetterRecipientInfo Implements IRentManagerRecipient.RecipientInfo
End Class
