Imports Alvinex.Core.Models

''' <summary>
''' Adds one Street line plus City, State and Zip to a mail recipient.
''' </summary>
Public Interface IRecipientWithAddress
    Inherits IMailRecipient
    Property Street() As String
    Property City() As String
    Property State() As String
    Property Zip() As String

End Interface
