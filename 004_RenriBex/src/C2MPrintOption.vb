' Reads print option lookup rows, either the full list or only those linked to one document class.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MPrintOption

    Public Function GetPrintOptions(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MPrintOptionID, C.C2MPrintOptionName, C.C2MPrintOptionDescription From C2MPrintOption C "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function
    ''' <summary>
    ''' The inner join through C2MDocumentClassPrintOption limits results to options with a link row
    ''' for DocumentClassID; the integer is formatted directly into the WHERE clause.
    ''' </summary>
    Public Function GetPrintOptionsForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MPrintOptionID, C.C2MPrintOptionName, C.C2MPrintOptionDescription From C2MPrintOption C INNER JOIN " _
        & "C2MDocumentClassPrintOption D ON C.C2MPrintOptionID = D.C2MPrintOptionID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

End Class
