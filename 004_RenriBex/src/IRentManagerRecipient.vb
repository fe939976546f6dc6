''' <summary>
''' Addressed recipient tied to an owner, a property, a contact and a unit, each held as an integer
''' ID beside a display string, plus letter recipient info.
''' </summary>
Public Interface IRentManagerRecipient
    Inherits IRecipientWithAddress

    Property OwnerID() As Integer
    Property Owner() As String

    Property PropertyID() As Integer
    Property [Property]() As String

    Property ContactID() As Integer
    Property ContactTypeID() As Integer
    Property ContactType() As String

    Property UnitID() As Integer
    Property Unit() As String

    Property RecipientInfo() As LetterRecipientInfo
End Interface
