' Holds one detail line of a credit card transaction. It can list the detail lines for a GL
' account, with an optional reconciled filter, and it can post an updated detail through the REST
' API under its parent transaction.
Imports Newtonsoft.Json

Public Class CreditCardTransactionDetail

	Public Property CreditCardTransactionDetailID() As Integer
	Public Property CreditCardTransactionID() As Integer
	Public Property TransactionDate() As Date
	Public Property PropertyID() As Integer
	Public Property UnitID() As Integer
	Public Property Is1099() As Boolean
	Public Property Amount() As Decimal
	Public Property Comment() As String
	Public Property GLAccountID() As Integer
	Public Property UpdateDate() As Date

	''' <summary>
	''' Builds a base query for every detail posted to the GL account, joined to its transaction,
	''' payee, GL name and card name, then appends one condition chosen by Reconciled. The default,
	''' ReconciledAll, appends nothing. Entities and SubEntities are left joined, so property and
	''' unit names can be null.
	''' </summary>
	Public Function GetCreditCardTransactionDetailsForGLAccount(ByVal ConnectionString As String, ByVal GLAccountID As Integer, Optional ByVal Reconciled As CreditCardTransaction.ReconciledAllYesNo = CreditCardTransaction.ReconciledAllYesNo.ReconciledAll) As DataTable
		'function to get the credit card transaction details for a GL account

		Dim getCommand As String
		Dim ReconiledCommand As String = ""
		Dim mySQLHelper As New MySQLHelper

		getCommand = "Select CCT.CreditCardTransactionID, CCTD.CreditCardTransactionDetailID, CCT.CreditCardID, GL2.Name as CreditCard, CCT.TransactionDate as Date, CCTD.EntityID As PropertyID, E.Name As PropertyName, " &
						"E.ShortName As PropertyShortName, CCTD.SubEntityID As UnitID, S.Name as UnitName, GL.GLAccountID, GL.NAME, A.AccountID As VendorID, " &
						"A.Name As VendorName, CCTD.Comment, CCTD.Is1099, CCTD.Amount " &
						"From CreditCardTransactions CCT " &
						"INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
						"INNER Join Accounts A On CCT.PayeeAccountID = A.AccountID " &
						"INNER Join GLAccounts GL ON CCTD.GLAccountID = GL.GLAccountID  " &
						"INNER JOIN GLAccounts GL2 ON CCT.CreditCardID = GL2.GLAccountID " &
						"Left OUTER JOIN Entities E ON CCTD.EntityID = E.EntityID " &
						"Left OUTER JOIN SubEntities S ON CCTD.SubEntityID = S.SubEntityID " &
						"WHERE CCTD.GLAccountID = " & GLAccountID.ToString() & " "

		' The base WHERE ends with a space so the appended AND clause joins correctly.
		' ReconciledYes keeps details whose transaction has a ReconcileID, and ReconciledNo keeps
		' those without one.
		Select Case Reconciled
			Case CreditCardTransaction.ReconciledAllYesNo.ReconciledAll
				ReconiledCommand = ""
			Case CreditCardTransaction.ReconciledAllYesNo.ReconciledYes
				ReconiledCommand = "AND CCT.ReconcileID IS NOT NULL "
			Case CreditCardTransaction.ReconciledAllYesNo.ReconciledNo
				ReconiledCommand = "AND CCT.ReconcileID IS NULL "
		End Select

		getCommand = getCommand & ReconiledCommand

		Return mySQLHelper.GetDataTable(ConnectionString, getCommand)

	End Function

	''' <summary>
	''' Serializes this instance as the body and posts it under the parent transaction, so
	''' CreditCardTransactionID must be set first: an ID of 15 gives the path
	''' /CreditCardTransactions/15/CreditCardTransactionDetails.
	''' </summary>
	Public Function UpdateCreditCardTransactionDetail(ByVal RestURL As String, ByVal APIToken As String) As PFDataResponse
		'function to update a credit card transaction detail

		Dim rmAPIHelper As New RentManagerAPIHelper
		Dim PFResponse As New PFDataResponse
		Dim body As String = JsonConvert.SerializeObject(Me)
		Dim serializer As New JsonSerializer()

		Dim getCommand As String = "/CreditCardTransactions/" & CreditCardTransactionID.ToString() & "/CreditCardTransactionDetails"

		Dim rmAPIResponse = rmAPIHelper.PostRentManagerData(RestURL, APIToken, getCommand, body, Nothing)
		' The helper's reply becomes the PFDataResponse returned to the caller.
		PFResponse.ProcessRMAPIError(rmAPIResponse, False)

		Return (PFResponse)

	End Function
End Class
