''' <summary>
''' Request and result types for electronic return receipts: a request carries an attach flag and a
''' list of job statuses, and each result wraps one job status with preparation and note outcomes,
''' deriving the recipient's first and last name from that job's recipient name.
''' </summary>
Public Class ElectronicReturnReceiptRequest
	Public Property AttachElectronicReturnReceipt As Boolean
	Public Property JobStatuses As IList(Of JobStatusRequest)
End Class

Public Class ElectronicReturnReceiptResult
	Inherits RecipientBase
	Implements IMailStatusResult

	''' <summary>
	''' Returns every space-separated word but the last, so "Mary Ann Smith" gives "Mary Ann"; a
	''' single word is returned whole. JobStatus must be set first, and assigned values are
	''' discarded.
	''' </summary>
	Public Overrides Property FirstName As String
		Get
			Dim nameData As String()
			Dim returnValue As String

			nameData = Me.JobStatus.RecipientName.Split(" ")

			If nameData.Length > 1 Then
				returnValue = String.Join(" ", nameData.Take(nameData.Length - 1))
			Else
				returnValue = Me.JobStatus.RecipientName
			End If

			Return returnValue
		End Get
		Set(value As String)
		End Set
	End Property

	''' <summary>
	''' Returns the final word, so "Mary Ann Smith" gives "Smith", while a one-word name like "Cher"
	''' gives an empty string.
	''' </summary>
	Public Overrides Property LastName As String
		Get
			Dim nameData As String()
			Dim returnValue As String

			nameData = Me.JobStatus.RecipientName.Split(" ")

			If nameData.Length > 1 Then
				returnValue = nameData.Last()
			Else
				returnValue = String.Empty
			End If

			Return returnValue
		End Get
		Set(value As String)
		End Set
	End Property

	Public Property Source As SendMail.SendMailSource? Implements IMailStatusResult.Source
	Public Property PreparationResult As PFResult(Of Uri) Implements IMailStatusResult.PreparationResult
	Public Property AttachNotesResult As PFResult Implements IMailStatusResult.AttachNotesResult
	Public Property JobStatus As JobStatusRequest Implements IMailStatusResult.JobStatus
	Public Property MailingHistoryCategoryID As Integer Implements IMailStatusResult.MailingHistoryCategoryID
	Public Property AlternateEntityID As Integer? Implements IMailStatusResult.AlternateEntityID
End Class

Public Class JobStatusRequest
	Public Property ID As Integer
	Public Property DocumentName As String
	Public Property RecipientName As String
	Public Property BarCode As String
End Class
