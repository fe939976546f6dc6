Imports Alvinex.Core.Models

''' <summary>
''' Adds the City to the Street, State and Zip every mail recipient has.
''' </summary>
Public Interface IRecipientWithAddress
    Inherits IMailRecipient
    Property City() As String

End Interface
