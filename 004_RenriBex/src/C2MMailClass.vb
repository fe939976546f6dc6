' Reads mail class lookup rows (ID, name, description), either the full list or only those allowed
' for one document class.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MMailClass

    Public Function GetMailClasses(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MMailClassID, C.C2MMailClassName, C.C2MMailClassDescription From C2MMailClass C "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function
    ''' <summary>
    ''' The inner join through C2MDocumentClassMailClass drops mail classes that have no link row
    ''' for the given DocumentClassID.
    ''' </summary>
    Public Function GetMailClassesForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MMailClassID, C.C2MMailClassName, C.C2MMailClassDescription From C2MMailClass C INNER JOIN " _
        & "C2MDocumentClassMailClass D ON C.C2MMailClassID = D.C2MMailClassID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

End Class
