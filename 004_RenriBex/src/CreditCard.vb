' These methods read and maintain credit card data from three sources. Rent Manager GL accounts
' filtered on account type 15 are listed through the REST helper, which is also used to delete a
' card transaction. A client's property-management-company cards live in the SQL Server
' ClientGLAccounts table, which RefreshPropertyManagementCompanyCreditCards replaces wholesale and
' the Get methods read. The last reconcile ID billed is read from and written to the client row
' through Client. Card transactions for a date range come from a MySQL table.
Imports System.Data.SqlClient
Imports PFProcs
Imports Newtonsoft.Json
Imports IxbeTix.Classes

Public Class CreditCard
    ''' <summary>
    ''' Name of the client-row column that GetLastCreditCardReconcileIDBilled reads.
    ''' </summary>
    Private Const ControlColumnLastCreditCardReconciledIDBilled As String = "LastCreditCardReconcileIDBilled"

    Public Function GetCreditCards(ByVal RestURL As String, ByVal APIToken As String, Optional ByVal ActiveOnly As Boolean = True) As DataTable
        Dim RestAPI As New RentManagerAPIHelper
        Dim PFDataResponse As New PFDataResponse
        Dim EntityURL As String
        Dim APIResponse As RMAPIResponse
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim ja As Newtonsoft.Json.Linq.JArray
        Dim jo As Newtonsoft.Json.Linq.JObject

        ' When ActiveOnly is True, a second filter joined by ";" keeps only active accounts. When
        ' it is False, inactive accounts are also returned.
        EntityURL = "/GLAccounts?fields=GLAccountID,IsActive,Name,Reference&filters=GeneraLedgerAccountType.GLAccountTypeID,eq,15" &
                    If(ActiveOnly, ";IsActive,eq,True", String.Empty)
        APIResponse = RestAPI.GetRentManagerData(RestURL, APIToken, EntityURL)
        PFDataResponse.ProcessRMAPIError(APIResponse, False)

        ' GLAccountID and Name are renamed to CreditCardID and CreditCardName in the returned
        ' table.
        dt.Columns.Add("CreditCardID", Type.GetType("System.Int32"))
        dt.Columns.Add("CreditCardName", Type.GetType("System.String"))
        dt.Columns.Add("Reference", Type.GetType("System.String"))
        dt.Columns.Add("IsActive", Type.GetType("System.Boolean"))

        ' On an API error or an empty body, the table is returned with columns only.
        If PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then
            ja = Newtonsoft.Json.Linq.JArray.Parse(APIResponse.ReturnData)

            For Each jo In ja
                dr = dt.NewRow
                dr.Item("CreditCardID") = jo.Item("GLAccountID")
                dr.Item("CreditCardName") = jo.Item("Name")
                dr.Item("Reference") = jo.Item("Reference")
                dr.Item("IsActive") = jo.Item("IsActive")
                dt.Rows.Add(dr)
            Next
        End If

        Return dt
    End Function

    Public Function GetPropertyManagementCompanyCreditCards(ByVal ConnectionString As String, ByVal ClientID As String) As DataTable
        Dim SQLHelper As New SQLServerHelper
        Dim SQL As String

        SQL = "SELECT GLA.ClientID, GLA.GLAccountID as CreditCardID, GLA.VendorID, GLA.IsPropertyManagementCompanyCreditCard " &
              "From ClientGLAccounts GLA " &
              "WHERE GLA.ClientID = '" & ClientID.ToString.Replace("'", "''") & "' " &
              "AND GLA.IsPropertyManagementCompanyCreditCard = 1 "

        GetPropertyManagementCompanyCreditCards = SQLHelper.GetDataTable(ConnectionString, SQL)

    End Function


    ''' <summary>
    ''' Joins the CreditCardID values with commas. Rows 12, 40 and 7 give "12,40,7", and no rows
    ''' give "". The integer ClientID is converted to the String parameter of
    ''' GetPropertyManagementCompanyCreditCards.
    ''' </summary>
    Public Function GetPropertyManagementCompanyCreditCardIDsAsString(ByVal ConnectionString As String, ByVal ClientID As Integer) As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim CreditCardIDs As String = ""
        Dim i As Integer
        dt = GetPropertyManagementCompanyCreditCards(ConnectionString, ClientID)
        For Each dr In dt.Rows
            i += 1
            CreditCardIDs = CreditCardIDs & dr.Item("CreditCardID").ToString
            ' The comma is added only while the counter is below the row count, so none trails the
            ' last ID.
            If i < dt.Rows.Count Then
                CreditCardIDs = CreditCardIDs & ","
            End If
        Next

        Return CreditCardIDs

    End Function

    Public Function GetLastCreditCardReconcileIDBilled(ByVal ConnectionString As String, ByVal ClientID As Integer) As Integer
        Dim Client As New Client
        Dim dt As DataTable

        dt = Client.GetClient(ConnectionString, ClientID)
        ' Returns 0 unless exactly one client row is found.
        If dt.Rows.Count = 1 Then
            GetLastCreditCardReconcileIDBilled = CInt(dt(0)(ControlColumnLastCreditCardReconciledIDBilled))
        Else
            GetLastCreditCardReconcileIDBilled = 0
        End If

    End Function
    Public Function SetLastCreditCardReconcileIDBilled(ByVal ConnectionString As String, ByVal ClientID As Integer, ByVal LastCreditCardReconcileIDBilled As Integer) As Integer
        Dim Client As New Client

        ' Delegates the update to Client and returns its result.
        Return Client.SetLastCreditCardReconcileIDBilled(ConnectionString, ClientID, LastCreditCardReconcileIDBilled)

    End Function
    Public Function RefreshPropertyManagementCompanyCreditCards(ByVal ConnectionString As String, ByVal ClientID As Integer, ByVal NewData As String) As Integer
        Dim RecordsAdded As Integer
        Dim ClientGLAccounts As List(Of ClientGLAccount)
        Dim ClientGLAccount As ClientGLAccount
        Dim SQL As String
        Dim SQLHelper As New SQLServerHelper
        ' The client's existing rows are deleted before NewData is parsed, so they are gone even
        ' if parsing or a later insert fails.
        SQL = "delete from ClientGLAccounts where ClientID = " & ClientID.ToString & " "
        SQLHelper.ExecuteSQLStatement(ConnectionString, SQL)

        ClientGLAccounts = JsonConvert.DeserializeObject(Of List(Of ClientGLAccount))(NewData)
        For Each ClientGLAccount In ClientGLAccounts
            ' The insert has no column list, so values follow the table's column order: client, GL
            ' account, vendor, then the Boolean flag written as 1 or 0.
            SQL = "insert into ClientGLAccounts values (" & ClientID.ToString & "," & ClientGLAccount.GLAccountID.ToString & "," & ClientGLAccount.VendorID.ToString & "," & Convert.ToInt32(ClientGLAccount.IsPropertyManagementCompanyCreditCard).ToString & ") "
            SQLHelper.ExecuteSQLStatement(ConnectionString, SQL)
            ' The count reflects only the inserts that ran, one per deserialized account.
            RecordsAdded += 1
        Next
        Return RecordsAdded
    End Function

    Public Function GetCreditCardTransactionsForDateRange(ByVal ConnectionString As String,
                                                          ByVal FromDate As Date,
                                                          Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim MySQLHelper As New MySQLHelper
        Dim SQL As String = "SELECT * from CreditCardTransactions C " &
                            "WHERE C.TransactionDate >= '" & FromDate.ToString("yyyy-MM-dd") & "' "
        ' An omitted ToDate equals Nothing, which is Date.MinValue, and leaves the range
        ' open-ended.
        If Not ToDate = Nothing Then
            SQL = SQL & "AND C.TransactionDate <= '" & ToDate.ToString("yyyy-MM-dd") & "' "
        End If
        Return MySQLHelper.GetDataTable(ConnectionString, SQL)
    End Function

    Public Function DeleteCreditCardTransaction(ByVal RestURL As String, ByVal APIToken As String, ByVal CreditCardTransactionID As Integer) As PFDataResponse
        Dim PFDataResponse As New PFDataResponse
        Dim RestAPI As New RentManagerAPIHelper
        Dim EntityURL As String
        Dim APIResponse As RMAPIResponse

        ' ID 42 gives "/CreditCardTransactions/42".
        EntityURL = "/CreditCardTransactions/" & CreditCardTransactionID.ToString
        APIResponse = RestAPI.DeleteRentManagerData(RestURL, APIToken, EntityURL)
        PFDataResponse.ProcessRMAPIError(APIResponse, False)

        DeleteCreditCardTransaction = PFDataResponse

    End Function

End Class
