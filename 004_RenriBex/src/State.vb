''' <summary>
''' State row model. GetStates returns every row of the State table through
''' SQLServerHelper.GetDataTable, with StateID cast to int, ordered by StateName.
''' </summary>
Public Class State
    Public Property StateID As Integer
    Public Property StateCode As String
    Public Property StateName As String

    Public Function GetStates(ConnectionString As String) As DataTable

        Dim h As New SQLServerHelper
        Dim sql As String

        sql = "SELECT CAST(S.StateID as int) As StateID, S.StateCode, S.StateName From [State] S ORDER BY S.StateName"

        Return h.GetDataTable(ConnectionString, sql)

    End Function

End Class
