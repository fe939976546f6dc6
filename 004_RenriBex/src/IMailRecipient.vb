Imports Alvinex.Core.Models

''' <summary>
''' The full names are read-only here; the other members can be set.
''' </summary>
Public Interface IMailRecipient
    ReadOnly Property FullNameWithComma() As String
    ReadOnly Property FullNameWithSpace() As String

    Property RecipientID() As Guid
    Property CostCode() As String

    Property FirstName() As String
    Property LastName() As String
    Property Street() As String
    Property State() As String
    Property Zip() As String
    Property ExternalRecipientID() As String
End Interface
