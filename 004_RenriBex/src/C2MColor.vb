' Reads color rows (id, name, description) from the C2MColor table through
' SQLServerHelper.GetDataTable: either all colors, or only those linked to one document class.
Imports System.Data
Imports System.Data.Common

Public Class C2MColor

#Region "Get Colors"
    ''' <summary>
    ''' Has no ORDER BY, so rows come back in whatever order the server returns them.
    ''' </summary>
    Function GetColors(ConnectionString As String) As DataTable

        Dim SQLHelper As New SQLServerHelper
        Dim sqlGetColors As String = "SELECT " &
                    "C.C2MColorID, " &
                    "C.C2MColorName, " &
                    "C.C2MColorDescription " &
                    "From C2MColor C "
        Return SQLHelper.GetDataTable(ConnectionString, sqlGetColors)

    End Function
#End Region

#Region "Get Colors For Document Class"
    ''' <summary>
    ''' Filters through the C2MDocumentClassColor link table. The integer id is written straight
    ''' into the SQL text, so class 7 with OrderByName True ends in "WHERE D.C2MDocumentClassID = 7
    ''' ORDER BY C.C2MColorName ". Without OrderByName, the row order is not fixed.
    ''' </summary>
    Function GetColorsForDocumentClass(ConnectionString As String, DocumentClassID As Integer, Optional ByVal OrderByName As Boolean = False) As DataTable

        Dim SQLHelper As New SQLServerHelper
        Dim sqlGetColors As String = "SELECT " &
                                        "C.C2MColorID, " &
                                        "C.C2MColorName, " &
                                        "C.C2MColorDescription " &
                                        "From C2MColor C " &
                                        "INNER JOIN C2MDocumentClassColor D ON C.C2MColorID = D.C2MColorID " &
                                        "WHERE D.C2MDocumentClassID = " & DocumentClassID.ToString & " " & If(OrderByName, "ORDER BY C.C2MColorName ", String.Empty)
        Return SQLHelper.GetDataTable(ConnectionString, sqlGetColors)

    End Function
#End Region

End Class
