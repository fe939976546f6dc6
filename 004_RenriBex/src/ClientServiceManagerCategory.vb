''' <summary>
''' Each instance holds one client's category mapping, and the class also reads and replaces those
''' mappings in the ClientServiceManagerCategory table. The two read methods return the same six
''' columns, one for a single client and category pair and one for all of a client's rows.
''' RefreshClientServiceManagerCategories replaces a client's whole set: it deletes the existing
''' rows, then deserializes a JSON array into instances of this class and inserts one row for each.
''' The properties therefore also define the JSON shape that refresh expects.
''' </summary>
Public Class ClientServiceManagerCategory

#Region "Properties"
    Public Property ClientID As Integer
    Public Property ServiceManagerCategoryID As Integer
    Public Property Name As String
    Public Property GLAccountID As Integer
    Public Property InventoryItemID As Integer
    Public Property ChargeTypeID As Integer
#End Region
#Region "Subs/Fucntions"
    Public Function GetServiceManagerCategoryForClient(ByVal ConnectionString As String,
                                                       ByVal ClientID As Integer,
                                                       ByVal ServiceManagerCategoryID As Integer) As DataTable

        Dim sql As String
        Dim sh As New SQLServerHelper

        ' Filters on both keys, so the result holds only rows for that client and category pair.
        sql = "select C.ClientID, C.ServiceManagerCategoryID, C.Name, C.GLAccountID, C.InventoryItemID, C.ChargeTypeID " &
              "from ClientServiceManagerCategory C " &
              "where C.ClientID = " & ClientID.ToString & " " &
              "And C.ServiceManagerCategoryID = " & ServiceManagerCategoryID.ToString & " "
        Return sh.GetDataTable(ConnectionString, sql)

    End Function
    Public Function GetServiceManagerCategoriesForClient(ByVal ConnectionString As String,
                                                         ByVal ClientID As Integer) As DataTable

        Dim sh As New SQLServerHelper
        ' Uses the same column list and order as the single-category query, so callers can read
        ' both results the same way.
        Dim sql = "select ClientID, ServiceManagerCategoryID, Name, GLAccountID, InventoryItemID, ChargeTypeID " &
                  "from ClientServiceManagerCategory where ClientID = " & ClientID.ToString & " "

        Return sh.GetDataTable(ConnectionString, sql)

    End Function
    Public Function RefreshClientServiceManagerCategories(ByVal ConnectionString As String,
                                                          ByVal ClientID As Integer,
                                                          ByVal NewData As String) As Integer

        Dim sql As String
        Dim sh As New SQLServerHelper
        Dim recordsInserted As Integer
        ' Runs before NewData is parsed, so JSON that fails to parse raises an exception after the
        ' client's old rows are already deleted.
        sql = "delete from ClientServiceManagerCategory where ClientID = " & ClientID.ToString & " "
        sh.ExecuteSQLStatement(ConnectionString, sql)
        ' Expects a JSON array of objects whose names match this class's properties; any ClientID
        ' in the JSON is ignored because the ClientID parameter is written instead. An empty array
        ' [] leaves the client with no rows and returns 0.
        Dim l = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of ClientServiceManagerCategory))(NewData)
        For Each csmc In l
            ' With no column list, the values must follow the table's column order, which matches
            ' the select order: ClientID, ServiceManagerCategoryID, Name, GLAccountID,
            ' InventoryItemID, ChargeTypeID. A missing Name becomes an empty string, with quotes
            ' doubled.
            sql = "insert into ClientServiceManagerCategory values " &
                  "(" & ClientID.ToString & "," &
                  csmc.ServiceManagerCategoryID.ToString & "," &
                  "'" & If(csmc.Name, String.Empty).Replace("'", "''") & "'," &
                   csmc.GLAccountID & "," &
                  csmc.InventoryItemID & "," &
                  csmc.ChargeTypeID & ") "
            sh.ExecuteSQLStatement(ConnectionString, sql)
            ' Counts statements issued, not the helper's return value; three array entries give 3.
            recordsInserted = recordsInserted + 1

        Next

        Return recordsInserted

    End Function
#End Region
End Class
