''' <summary>
''' A mail-status recipient whose data comes from its JobStatus. FirstName and LastName are derived
''' by splitting JobStatus.RecipientName on spaces: the last word becomes LastName and all earlier
''' words form FirstName. For example, "Mary Ann Lee" gives FirstName "Mary Ann" and LastName "Lee".
''' A one-word name such as "Lee" becomes FirstName, and LastName is empty. JobStatus must be set
''' before either name is read, or the getter throws a NullReferenceException. Both setters throw,
''' so the names cannot be assigned directly.
''' </summary>
Public Class ConfirmationOfMailingResult
    Inherits RecipientBase
    Implements IMailStatusResult

    Public Property Source As SendMail.SendMailSource? Implements IMailStatusResult.Source
    Public Property PreparationResult As PFResult(Of Uri) Implements IMailStatusResult.PreparationResult
    Public Property AttachNotesResult As PFResult Implements IMailStatusResult.AttachNotesResult
    Public Property JobStatus As JobStatusRequest Implements IMailStatusResult.JobStatus
    Public Property MailingHistoryCategoryID As Integer Implements IMailStatusResult.MailingHistoryCategoryID
    Public Property AlternateEntityID As Integer? Implements IMailStatusResult.AlternateEntityID
    Public Overrides Property FirstName As String
        Get
            Dim nameParts As String() = JobStatus.RecipientName.Split(" ")
            If nameParts.Length > 1 Then
                Return String.Join(" ", nameParts.Take(nameParts.Length - 1))
            Else
                Return JobStatus.RecipientName
            End If
        End Get

        Set(value As String)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overrides Property LastName As String
        Get
            Dim nameParts As String() = JobStatus.RecipientName.Split(" ")
            If nameParts.Length > 1 Then
                Return nameParts.Last
            Else
                Return String.Empty
            End If
        End Get

        Set(value As String)
            Throw New NotImplementedException
        End Set
    End Property
End Class
