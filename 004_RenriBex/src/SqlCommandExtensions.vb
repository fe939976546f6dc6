' Runs a scalar SqlCommand and casts its result to T, returning T's default when the result is
' DBNull or Nothing.
Imports Microsoft.Data.SqlClient
Imports System.Runtime.CompilerServices

Public Module SqlCommandExtensions
  <Extension()>
  Public Function ExecuteScalar(Of T)(command As SqlCommand) As T
    ExecuteScalar = Nothing
    Dim result = command.ExecuteScalar()
    If result IsNot DBNull.Value And result IsNot Nothing Then
      ExecuteScalar = CType(result, T)
    End If
  End Function
End Module
