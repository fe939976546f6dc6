''' <summary>
''' Routes a SQL string to one of two back ends. When ConnectionString is Nothing, the SQL goes
''' through DbBridgeHelper with the bridge parameters; otherwise it goes directly to SQL Server
''' through SQLServerHelper. Both methods use the same test, so a caller picks the route by passing
''' Nothing or a connection string.
''' </summary>
Public Class DataProvider

    Public Function GetDataTable(ByVal ConnectionString As String, ByVal BridgeParams As DbBridgeConnectionParams, ByVal strSQL As String) As DataTable

        ' Only Nothing selects the bridge; an empty string still goes to SQLServerHelper.
        If ConnectionString Is Nothing Then
            Dim BridgeHelper As New DbBridgeHelper
            Dim dtSolution = BridgeHelper.GetDataTable(BridgeParams, strSQL)
            Return dtSolution
        Else
            Dim sqlhelper As New SQLServerHelper
            Dim dtmaui = sqlhelper.GetDataTable(ConnectionString, strSQL)
            Return dtmaui
        End If

    End Function

    Public Function ExecuteSQLStatement(ByVal ConnectionString As String, ByVal BridgeParams As DbBridgeConnectionParams, ByVal strSQL As String) As Integer

        'returns 0 for success, -1 for failure

        If ConnectionString Is Nothing Then
            Dim BridgeHelper As New DbBridgeHelper
            Return BridgeHelper.ExecuteSQLStatement(BridgeParams, strSQL)
        Else
            Dim sqlhelper As New SQLServerHelper
            Return sqlhelper.ExecuteSQLStatement(ConnectionString, strSQL)
        End If

    End Function

End Class
