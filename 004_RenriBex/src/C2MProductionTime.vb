' Reads production time lookup rows (ID, name, description), either the full list or only those
' linked to a document class.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MProductionTime

    Public Function GetProductionTimes(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MProductionTimeID, C.C2MProductionTimeName, C.C2MProductionTimeDescription From C2MProductionTime C "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function
    ''' <summary>
    ''' Joins C2MDocumentClassProductionTime on the ID, so a DocumentClassID with no link rows
    ''' yields an empty table with the same three columns.
    ''' </summary>
    Public Function GetProductionTimesForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MProductionTimeID, C.C2MProductionTimeName, C.C2MProductionTimeDescription From C2MProductionTime C INNER JOIN " _
        & "C2MDocumentClassProductionTime D ON C.C2MProductionTimeID = D.C2MProductionTimeID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

End Class
