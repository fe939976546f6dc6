' Reads the C2MLayout lookup table, either all layouts or only those linked to a given document
' class.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MLayout

    Public Function GetLayouts(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MLayoutID, C.C2MLayoutName, C.C2MLayoutDescription From C2MLayout C "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function
    ''' <summary>
    ''' Joins through C2MDocumentClassLayout; for example DocumentClassID 7 produces "WHERE
    ''' D.C2MDocumentClassID = 7 ", returning only layouts mapped to that class.
    ''' </summary>
    Public Function GetLayoutsForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MLayoutID, C.C2MLayoutName, C.C2MLayoutDescription From C2MLayout C INNER JOIN " _
        & "C2MDocumentClassLayout D ON C.C2MLayoutID = D.C2MLayoutID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

End Class
