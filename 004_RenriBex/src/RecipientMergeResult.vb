' Mail-status result for one merge recipient. It pairs the job status with the preparation and
' note-attachment results. First and last names are derived from JobStatus.RecipientName by
' splitting on spaces. Setting either name throws, so both names can only be read.
Imports ixbetix = RenriBex
Imports System.Linq

Public Class RecipientMergeResult
    Inherits RecipientBase
    Implements IMailStatusResult

    ''' <summary>
    ''' Source of the Send Mail request - either Command Line or the User Interface
    ''' </summary>
    ''' <returns></returns>
    Public Property Source As System.Nullable(Of SendMail.SendMailSource) Implements IMailStatusResult.Source
    Public Overrides Property FirstName As String
        Get
            ' Example: "Ann Marie Lee" gives "Ann Marie", while a one-word name is returned whole.
            ' JobStatus and its RecipientName must already be set.
            Dim names = JobStatus.RecipientName.Split(" ")
            If names.Length > 1 Then
                Return String.Join(" ", names.Take(names.Length - 1))
            End If
            Return JobStatus.RecipientName
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    Public Overrides Property LastName As String
        Get
            Dim names = JobStatus.RecipientName.Split(" ")
            If names.Length > 1 Then
                ' Example: "Ann Marie Lee" gives "Lee". A one-word name gives an empty last name,
                ' so the same word never appears in both names.
                Return names.Last()
            End If
            Return String.Empty
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    Public Property PreparationResult As ixbetix.PFResult(Of Uri) Implements IMailStatusResult.PreparationResult
    Public Property AttachNotesResult As ixbetix.PFResult Implements IMailStatusResult.AttachNotesResult

    Public Property JobStatus As JobStatusRequest Implements IMailStatusResult.JobStatus
    Public Property MailingHistoryCategoryID As Integer Implements IMailStatusResult.MailingHistoryCategoryID
    Public Property AlternateEntityID As Integer? Implements IMailStatusResult.AlternateEntityID
End Class
