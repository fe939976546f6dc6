' Represents a credit card transaction and reads the reconciled card activity that has not yet
' been billed. Adding a transaction copies the arguments onto the instance, serializes the whole
' instance to JSON and posts it to the REST endpoint, returning a PFDataResponse built from the
' reply. The four query methods share one pattern: each unions card transaction details with check
' details drawn on the same card's bank ID, negates amounts whose IsDebitCreditSwitched flag is 1,
' and keeps only rows whose ReconcileID is above the last billed reconcile ID. They go from coarse
' to fine: totals per card, per property and unit, per owner, and then the line items for one
' owner.
Imports Newtonsoft.Json


Public Class CreditCardTransaction

	''' <summary>
	''' Filter choice read by
	''' CreditCardTransactionDetail.GetCreditCardTransactionDetailsForGLAccount: ReconciledAll adds
	''' no condition, ReconciledYes keeps transactions that have a ReconcileID, and ReconciledNo
	''' keeps those without one.
	''' </summary>
	Public Enum ReconciledAllYesNo
		ReconciledAll = 0
		ReconciledYes = 1
		ReconciledNo = 2
	End Enum

	Public Property ID() As Integer
	Public Property CreditCardID() As Integer
	Public Property AccountID() As Integer
	Public Property Reference() As String
	Public Property Comment() As String
	Public Property Amount() As Decimal
	Public Property TransactionDate() As DateTime
	''' <summary>
	''' Detail lines that are serialized along with the transaction in the body
	''' AddCreditCardTransaction posts.
	''' </summary>
	Public Property CreditCardTransactionDetails As List(Of CreditCardTransactionDetail)

	''' <summary>
	''' Overwrites this instance's properties with the arguments before serializing it, so any
	''' values the instance held before the call are replaced and stay replaced afterwards.
	''' </summary>
	Public Function AddCreditCardTransaction(ByVal RestURL As String, ByVal APIToken As String, ByVal CreditCardID As Integer, ByVal AccountID As Integer, ByVal Reference As String,
		ByVal Comment As String, ByVal TransactionDate As DateTime, ByVal CreditCardTransactionDetails As List(Of CreditCardTransactionDetail)) As PFDataResponse
		'function to add a new credit card transaction

		Dim rmAPIHelper As New RentManagerAPIHelper
		Dim PFResponse As New PFDataResponse

		' Every body posted by this method carries an ID of -1, whatever ID the instance held
		' before.
		Me.ID = -1
		Me.CreditCardID = CreditCardID
		Me.AccountID = AccountID
		Me.Reference = Reference
		Me.Comment = Comment
		Me.TransactionDate = TransactionDate
		Me.CreditCardTransactionDetails = CreditCardTransactionDetails

		Dim getCommand As String = "/CreditCardTransactions/"

		' Serializes the instance itself, so every public property, including the detail list,
		' becomes a field of the JSON body.
		Dim body = JsonConvert.SerializeObject(Me)

		' The body is posted to RestURL plus the CreditCardTransactions path above, using the
		' given token.
		Dim rmAPIResponse = rmAPIHelper.PostRentManagerData(RestURL, APIToken, getCommand, body, Nothing)
		' The helper's reply is turned into the PFDataResponse that this method returns.
		PFResponse.ProcessRMAPIError(rmAPIResponse, False)

		Return (PFResponse)

	End Function

	''' <summary>
	''' Returns one row per card with its net unbilled amount and the highest ReconcileID recorded
	''' for that card in Reconciles, ordered by that ID ascending. Example: with unswitched details
	''' of 120 and a switched detail of 50, all reconciled after the billed ID, the card's Amount is
	''' 120 - 50 = 70.
	''' </summary>
	Public Function GetNonProcessedReconciledTransactionsByCard(ByVal ConnectionString As String, ByVal PropertyManagementCompanyCreditCardIDs As String, ByVal LastCreditCardReconcileIDBilled As Integer) As DataTable
		'function to get the non processed reconciled totals for the given credit cards
		Dim mySQLHelper As New MySQLHelper
		Dim command As String

		'only whole numbers go into the ID list
		Dim creditCardIDList As New List(Of String)
		' A null argument is treated as an empty string; each comma-separated piece is trimmed and
		' kept only if it parses as an Integer, so " 12, abc,7 " gives the list 12 and 7.
		For Each idText As String In If(PropertyManagementCompanyCreditCardIDs, "").Split(","c)
			Dim parsedID As Integer
			If Integer.TryParse(idText.Trim(), parsedID) Then creditCardIDList.Add(parsedID.ToString())
		Next
		' Joined back as "12,7" and placed inside each IN (...) clause of the query below.
		Dim safeCreditCardIDs As String = String.Join(",", creditCardIDList)

		' Four branches are combined with UNION ALL, so equal amounts are all kept: check details
		' and card transaction details, each once as stored and once negated when
		' IsDebitCreditSwitched is 1. Check rows match a card through Checks.BankID, card
		' transaction rows through CreditCardID. ReconcileID > the billed ID keeps only rows
		' reconciled after it: with a billed ID of 40, 41 is included but 40 is not, and a NULL
		' ReconcileID never satisfies the comparison. LastReconcileID comes from Reconciles for
		' the card, so every row of one card carries the same value and the outer Max only
		' collapses it.
		command = "SELECT CreditCardID, CreditCardName, Sum(Amount) AS Amount, Max(LastReconcileID) AS LastReconcileID FROM ( " &
					"SELECT C.BankID AS CreditCardID, GL.NAME As CreditCardName, CD.Amount, ( Select MAX(R.ReconcileID) From Reconciles R Where R.BankID = C.BankID) As LastReconcileID " &
					"From Checks C " &
					"INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
					"INNER Join GLAccounts GL ON C.BankID = GL.GLAccountID " &
					"WHERE C.BankID In (" & safeCreditCardIDs & ") And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 0 " &
					"UNION ALL " &
					"SELECT C.BankID AS CreditCardID, GL.NAME As CreditCardName, (CD.Amount * -1) as Amount, ( Select MAX(R.ReconcileID) From Reconciles R Where R.BankID = C.BankID) As LastReconcileID " &
					"From Checks C " &
					"INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
					"INNER Join GLAccounts GL ON C.BankID = GL.GLAccountID " &
					"WHERE C.BankID In (" & safeCreditCardIDs & ") And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 1 " &
					"UNION ALL " &
					"Select CCT.CreditCardID, GL.NAME As CreditCardName, CCTD.Amount, ( Select MAX(R.ReconcileID) From Reconciles R Where R.BankID = CCT.CreditCardID) As LastReconcileID " &
					"From CreditCardTransactions CCT  " &
					"INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
					"INNER Join GLAccounts GL ON CCT.CreditCardID = GL.GLAccountID " &
					"WHERE CCT.CreditCardID In (" & safeCreditCardIDs & ") And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 0 " &
					"UNION ALL " &
					"Select CCT.CreditCardID, GL.NAME As CreditCardName, (CCTD.Amount * -1) as Amount, ( Select MAX(R.ReconcileID) From Reconciles R Where R.BankID = CCT.CreditCardID) As LastReconcileID " &
					"From CreditCardTransactions CCT  " &
					"INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
					"INNER Join GLAccounts GL ON CCT.CreditCardID = GL.GLAccountID " &
					"WHERE CCT.CreditCardID In (" & safeCreditCardIDs & ") And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 1 " &
					") CCAndBank " &
					"GROUP BY CreditCardID, CreditCardName " &
					"ORDER BY LastReconcileID "

		Return mySQLHelper.GetDataTable(ConnectionString, command)
	End Function

	''' <summary>
	''' Nets the card's unbilled reconciled amounts per property and unit, using the same
	''' four-branch union and sign rule as the per-card totals but filtering on a single card ID.
	''' Check details and card transaction details both map EntityID to PropertyID and SubEntityID
	''' to UnitID.
	''' </summary>
	Public Function GetNonProcessedReconciledTransactions(ByVal ConnectionString As String, ByVal CreditCardID As Integer, ByVal LastCreditCardReconcileIDBilled As Integer) As DataTable
		'function to get the non processed reconciled totals for a credit card by property and unit
		Dim mySQLHelper As New MySQLHelper
		Dim command As String

		' Rows with the same card, property and unit are summed across checks and card
		' transactions, so a check detail of 30 and a switched card detail of 10 on unit 5 give
		' one row of 20.
		command = "SELECT CreditCardID, PropertyID, UnitID, SUM(Amount) AS Amount " &
				  "FROM ( " &
				  "SELECT C.BankID AS CreditCardID, CD.EntityID As PropertyID, CD.SubEntityID As UnitID, CD.Amount From checks C " &
				  "INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
				  "WHERE C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 0 " &
				  "UNION ALL " &
				  "SELECT C.BankID AS CreditCardID, CD.EntityID As PropertyID, CD.SubEntityID As UnitID, (CD.Amount * -1) As Amount From checks C " &
				  "INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
				  "WHERE C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 1 " &
				  "UNION ALL " &
				  "Select CCT.CreditCardID, CCTD.EntityID As PropertyID, CCTD.SubEntityID As UnitID, CCTD.Amount From CreditCardTransactions CCT " &
				  "INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
				  "WHERE CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 0 " &
				  "UNION ALL " &
				  "Select CCT.CreditCardID, CCTD.EntityID As PropertyID, CCTD.SubEntityID As UnitID, (CCTD.Amount * -1) As Amount From CreditCardTransactions CCT " &
				  "INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
				  "WHERE CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 1 " &
				  "ORDER BY CreditCardID, PropertyID, UnitID " &
				  ") AS CCAndChecks " &
				  "GROUP BY CreditCardID, PropertyID, UnitID "

		Return mySQLHelper.GetDataTable(ConnectionString, command)
	End Function

	''' <summary>
	''' Splits the card's unbilled amounts among property owners through OwnerContracts and returns
	''' one summed row per owner and owner name.
	''' </summary>
	Public Function GetNonProcessedReconciledTransactionsByOwnerForCard(ByVal ConnectionString As String, ByVal CreditCardID As Integer, ByVal LastCreditCardReconcileIDBilled As Integer) As DataTable
		'function to get the non processed reconciled totals for a credit card by owner
		Dim mySQLHelper As New MySQLHelper
		Dim ixbeTixsystem As New PFDataSystem
		Dim command As String

		' Each detail is multiplied by the owner's contract percentage divided by 100, so a detail
		' of 200 on a property with a 25 percent owner contributes 50, or -50 when switched. A
		' contract counts only when ContractTo is NULL or falls on or after the date part of the
		' transaction date. A property with several qualifying contracts yields one row per
		' contract, and the inner joins drop any detail with no matching contract or owner
		' account.
		command = "SELECT OwnerID, OwnerName, SUM(Amount) as Amount FROM ( " &
					  "SELECT OC.OwnerID, A.NAME As OwnerName, (OC.Percentage / 100 * CCTD.Amount) As Amount " &
					  "From CreditCardTransactions CCT  " &
					  "INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID  " &
					  "INNER Join OwnerContracts OC ON CCTD.EntityID = OC.PropertyID  " &
					  "INNER Join Accounts A ON OC.ownerID = A.AccountID  " &
					  "WHERE CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 0 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(CCT.TransactionDate)) " &
					  "UNION ALL " &
					  "SELECT OC.OwnerID, A.NAME As OwnerName, (OC.Percentage / 100 * CCTD.Amount * -1) as Amount " &
					  "From CreditCardTransactions CCT  " &
					  "INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID  " &
					  "INNER Join OwnerContracts OC ON CCTD.EntityID = OC.PropertyID  " &
					  "INNER Join Accounts A ON OC.ownerID = A.AccountID  " &
					  "WHERE CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 1 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(CCT.TransactionDate)) " &
					  "UNION ALL " &
					  "Select OC.OwnerID, A.NAME As OwnerName, (OC.Percentage / 100 * CD.Amount) as Amount " &
					  "From Checks C  " &
					  "INNER Join checkdetails CD ON C.CheckID = CD.CheckID  " &
					  "INNER Join OwnerContracts OC ON CD.EntityID = OC.PropertyID  " &
					  "INNER Join Accounts A ON OC.ownerID = A.AccountID  " &
					  "WHERE C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 0 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(C.TransactionDate)) " &
					  "UNION ALL " &
					  "Select OC.OwnerID, A.NAME As OwnerName, (OC.Percentage / 100 * CD.Amount * -1) As Amount " &
					  "From Checks C  " &
					  "INNER Join checkdetails CD ON C.CheckID = CD.CheckID  " &
					  "INNER Join OwnerContracts OC ON CD.EntityID = OC.PropertyID  " &
					  "INNER Join Accounts A ON OC.ownerID = A.AccountID  " &
					  "WHERE C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 1 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(C.TransactionDate)) " &
					  ") AS ChecksAndCC " &
					  "GROUP BY OwnerID, OwnerName "


		Return mySQLHelper.GetDataTable(ConnectionString, command)
	End Function
	''' <summary>
	''' Lists the individual lines behind one owner's share of the card's unbilled amounts. Each
	''' line carries its date, property, unit, GL account, vendor, comment and the owner's
	''' percentage of the amount, using the same sign rule and contract date test as the per-owner
	''' totals.
	''' </summary>
	Public Function GetNonProcessedReconciledTransactionsForCardAndOwner(ByVal ConnectionString As String, ByVal CreditCardID As Integer,
																		 ByVal OwnerID As Integer, ByVal LastCreditCardReconcileIDBilled As Integer) As DataTable
		'function to get the non processed reconciled transactions of a credit card for an owner
		Dim mySQLHelper As New MySQLHelper
		Dim ixbeTixsystem As New PFDataSystem
		Dim command As String


		' Card transaction details take their GL account from CCTD.GLAccountID, while check
		' details join CashDebitID when unswitched and CashCreditID when switched, so the two
		' kinds of check line name different GL columns. Entities and SubEntities are left joined,
		' so a line with no matching property or unit keeps its row with null names. The vendor,
		' contract and GL joins are inner and drop lines without a match. The closing ORDER BY
		' sorts the whole union by property short name and then unit name.
		command = "SELECT CCT.TransactionDate as Date, CCTD.EntityID AS PropertyID, E.Name as PropertyName, E.ShortName AS PropertyShortName, CCTD.SubEntityID As UnitID, " &
					"s.Name As UnitName, GL.GLAccountID, GL.NAME As GLAccountName, A.AccountID As VendorID, A.Name As VendorName, CCTD.Comment, " &
					"(OC.Percentage / 100 * CCTD.Amount) as Amount " &
					"From CreditCardTransactions CCT " &
					"INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
					"INNER Join Accounts A On CCT.PayeeAccountID = A.AccountID " &
					"INNER Join OwnerContracts OC ON CCTD.EntityID = OC.PropertyID " &
					"INNER Join GLAccounts GL On CCTD.GLAccountID = GL.GLAccountID " &
					"Left OUTER JOIN Entities E ON CCTD.EntityID = E.EntityID " &
					"Left OUTER JOIN SubEntities S ON CCTD.SubEntityID = S.SubEntityID " &
					"WHERE OC.OwnerID = " & OwnerID.ToString() & " And CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 0 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(CCT.TransactionDate)) " &
					"UNION ALL " &
					"SELECT CCT.TransactionDate as Date, CCTD.EntityID AS PropertyID, E.Name as PropertyName, E.ShortName AS PropertyShortName, CCTD.SubEntityID As UnitID, " &
					"s.Name As UnitName, GL.GLAccountID, GL.NAME As GLAccountName, A.AccountID As VendorID, A.Name As VendorName, CCTD.Comment, " &
					"(OC.Percentage / 100 * CCTD.Amount * -1) as Amount " &
					"From CreditCardTransactions CCT " &
					"INNER Join CreditCardTransactionDetails CCTD ON CCT.CreditCardTransactionID = CCTD.CreditCardTransactionID " &
					"INNER Join Accounts A On CCT.PayeeAccountID = A.AccountID " &
					"INNER Join OwnerContracts OC ON CCTD.EntityID = OC.PropertyID " &
					"INNER Join GLAccounts GL On CCTD.GLAccountID = GL.GLAccountID " &
					"Left OUTER JOIN Entities E ON CCTD.EntityID = E.EntityID " &
					"Left OUTER JOIN SubEntities S ON CCTD.SubEntityID = S.SubEntityID " &
					"WHERE OC.OwnerID = " & OwnerID.ToString() & " And CCT.CreditCardID = " & CreditCardID.ToString() & " And CCT.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CCTD.IsDebitCreditSwitched = 1 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(CCT.TransactionDate)) " &
					"UNION ALL " &
					"Select C.TransactionDate As Date, CD.EntityID As PropertyID, E.Name As PropertyName, E.ShortName AS PropertyShortName, CD.SubEntityID As UnitID, " &
					"s.Name As UnitName, GL.GLAccountID, GL.NAME As GLAccountName, A.AccountID As VendorID, A.Name As VendorName, CD.Comment, " &
					"(OC.Percentage / 100 * CD.Amount) As Amount " &
					"From checks C " &
					"INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
					"INNER Join Accounts A On C.PayeeAccountID = A.AccountID " &
					"INNER Join OwnerContracts OC ON CD.EntityID = OC.PropertyID " &
					"INNER Join GLAccounts GL On CD.CashDebitID = GL.GLAccountID " &
					"Left OUTER JOIN Entities E ON CD.EntityID = E.EntityID " &
					"Left OUTER JOIN SubEntities S ON CD.SubEntityID = S.SubEntityID " &
					"WHERE OC.OwnerID = " & OwnerID.ToString() & " And C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 0 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(C.TransactionDate)) " &
					"UNION ALL " &
					"Select C.TransactionDate As Date, CD.EntityID As PropertyID, E.Name As PropertyName, E.ShortName AS PropertyShortName, CD.SubEntityID As UnitID, " &
					"s.Name As UnitName, GL.GLAccountID, GL.NAME As GLAccountName, A.AccountID As VendorID, A.Name As VendorName, CD.Comment, (OC.Percentage / 100 * CD.Amount * -1) as Amount " &
					"From checks C " &
					"INNER Join CheckDetails CD ON C.CheckID = CD.CheckID " &
					"INNER Join Accounts A On C.PayeeAccountID = A.AccountID " &
					"INNER Join OwnerContracts OC ON CD.EntityID = OC.PropertyID " &
					"INNER Join GLAccounts GL On CD.CashCreditID = GL.GLAccountID " &
					"Left OUTER JOIN Entities E ON CD.EntityID = E.EntityID " &
					"Left OUTER JOIN SubEntities S ON CD.SubEntityID = S.SubEntityID " &
					"WHERE OC.OwnerID = " & OwnerID.ToString() & " And C.BankID = " & CreditCardID.ToString() & " And C.ReconcileID > " & LastCreditCardReconcileIDBilled.ToString() & " And CD.IsDebitCreditSwitched = 1 AND (OC.ContractTo IS NULL OR OC.ContractTo >= Date(C.TransactionDate)) Order by PropertyShortName, UnitName "


		Return mySQLHelper.GetDataTable(ConnectionString, command)
	End Function

End Class
