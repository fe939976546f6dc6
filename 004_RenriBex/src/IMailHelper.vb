' Mail helper contract over a file-result type T and a recipient type. It exposes validation of
' recipients, an initialize step that returns a Guid, and a run that maps each letter-recipients
' group to a T.
Imports Alvinex.Core.Models

Public Interface IMailHelper(Of T As {PFResult(Of FileDefinition)}, KMailRecipient As {IMailRecipient})
    Function Validate() As PFResult(Of IList(Of SendMailResult(Of KMailRecipient)))
    Function Initilize() As Guid
    Function Run(ByVal mergeLetters As Boolean) As IDictionary(Of LetterRecipients, T)
End Interface
