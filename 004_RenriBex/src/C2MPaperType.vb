' Reads paper type lookup rows, either all of them or those linked to one document class through
' C2MDocumentClassPaperType.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MPaperType

    Public Function GetPaperTypes(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MPaperTypeID, C.C2MPaperTypeName, C.C2MPaperTypeDescription From C2MPaperType C "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

    ''' <summary>
    ''' Unlike the full list, this query also returns D.IsPrimary from the link table, so callers
    ''' can tell which paper type is marked primary for the class.
    ''' </summary>
    Public Function GetPaperTypesForDocumentClass(ByVal ConnectionString As String, ByVal DocumentClassID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT C.C2MPaperTypeID, C.C2MPaperTypeName, C.C2MPaperTypeDescription, D.IsPrimary From C2MPaperType C INNER JOIN " _
        & "C2MDocumentClassPaperType D ON C.C2MPaperTypeID = D.C2MPaperTypeID WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function

End Class
