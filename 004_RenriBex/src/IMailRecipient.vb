Imports Alvinex.Core.Models

''' <summary>
''' The full names are read-only here; RecipientID and CostCode can be set.
''' </summary>
Public Interface IMailRecipient
    ReadOnly Property FullNameWithComma() As String
    ReadOnly Property FullNameWithSpace() As String

    Property RecipientID() As Guid
    Property CostCode() As String
End Interface
