' Runs raw SQL text against SQL Server. Every method except GetDataReader builds its own
' connection from a connection string and disposes it before returning. Statements are plain
' strings without parameters, so callers embed values as literals through PrepareStringForSQL or
' PrepareStringNullOrEmpty.
Imports Microsoft.Data.SqlClient
Imports System.Threading.Tasks

Public Class SQLServerHelper
    Public Const HashAlgorithm As String = "SHA2_256"

    Public Function GetConnection(ConnectionString As String) As SqlConnection

        Dim cnSQL As New SqlConnection With {
            .ConnectionString = ConnectionString
        }

        Return cnSQL

    End Function

    ''' <summary>
    ''' Always returns 0, whatever row count ExecuteNonQuery reports; failures surface only as
    ''' exceptions.
    ''' </summary>
    Public Function ExecuteSQLStatement(ConnectionString As String, strSQL As String) As Integer

        Using cnSQL As SqlConnection = GetConnection(ConnectionString)
            cnSQL.Open()
            Using cmdSQL As SqlCommand = cnSQL.CreateCommand()
                cmdSQL.CommandText = strSQL
                cmdSQL.ExecuteNonQuery()
            End Using
        End Using

        Return 0

    End Function

    Public Function ExecuteScalar(Of T)(ConnectionString As String, strSQL As String) As T
        ExecuteScalar = Nothing
        Using cnSQL As SqlConnection = GetConnection(ConnectionString)
            cnSQL.Open()
            Using cmdSQL As SqlCommand = cnSQL.CreateCommand()
                cmdSQL.CommandText = strSQL
                Dim returnObject As Object = cmdSQL.ExecuteScalar()
                ' Both DBNull and Nothing leave the default of T, e.g. Nothing for String or 0 for
                ' Integer. Any other value goes through CType, which throws if it cannot convert.
                If returnObject IsNot DBNull.Value And returnObject IsNot Nothing Then
                    ExecuteScalar = CType(returnObject, T)
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The caller owns the connection. It must arrive closed, since Open is called here, and must
    ''' stay open while the returned reader is read. Closing it is left to the caller.
    ''' </summary>
    Public Function GetDataReader(cnSQL As SqlConnection, strSQl As String) As SqlDataReader

        cnSQL.Open()

        Using cmdSQL As SqlCommand = cnSQL.CreateCommand
            cmdSQL.CommandText = strSQl
            GetDataReader = cmdSQL.ExecuteReader()
        End Using

    End Function

    Public Function GetDataTable(ConnectionString As String, strSQL As String) As DataTable

        Const TABLE_NAME As String = "Table"
        Dim tbl As New DataTable(TABLE_NAME)

        Using cnSQL As SqlConnection = GetConnection(ConnectionString)
            Using dataAdapter = New SqlDataAdapter(strSQL, cnSQL)
                ' Fill opens and closes the connection itself when it starts closed, so no
                ' explicit Open is needed here.
                dataAdapter.Fill(tbl)
            End Using
        End Using

        Return tbl

    End Function

    Public Function PrepareStringForSQL(OriginalString As String) As String

        ' Doubles each single quote so the text can sit inside a quoted SQL literal, e.g. O'Neil
        ' becomes O''Neil.
        Return Replace(OriginalString, "'", "''")

    End Function

    Public Function PrepareStringNullOrEmpty(OriginalString As String) As String

        ' Null and empty both become the bare keyword NULL. Other text is escaped and wrapped in
        ' quotes, e.g. ab becomes 'ab'.
        If String.IsNullOrEmpty(OriginalString) Then
            Return "NULL"
        End If

        Return String.Format("'{0}'", PrepareStringForSQL(OriginalString))

    End Function

    Public Function GetDatabaseName(ConnectionString As String) As String

        Dim helper As New SQLServerHelper()

        Dim strSQL As String = "Select DB_Name() "

        Dim tblServer As DataTable = helper.GetDataTable(ConnectionString, strSQL)

        ' Any result other than exactly one row yields an empty string.
        If (tblServer.Rows.Count <> 1) Then
            Return ""
        End If

        Return tblServer(0)(0)

    End Function

    Public Async Function ExecuteSQLStatementAsync(ConnectionString As String, strSQL As String) As Task(Of Integer)

        Using cnSQL As SqlConnection = GetConnection(ConnectionString)
            ' The connection opens synchronously and only the statement is awaited. Like the
            ' synchronous version, it returns 0.
            cnSQL.Open()
            Using cmdSQL As SqlCommand = cnSQL.CreateCommand()
                cmdSQL.CommandText = strSQL
                Await cmdSQL.ExecuteNonQueryAsync()
            End Using
        End Using

        Return 0

    End Function

End Class
