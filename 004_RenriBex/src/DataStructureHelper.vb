''' <summary>
''' Small DataTable utilities. One sums a column, one renders a table as an HTML string, and one
''' builds a DataTable from any sequence of objects by reading their public properties through
''' reflection.
''' </summary>
Public Class DataStructureHelper

    Public Function GetColumnSum(ByVal dt As DataTable, ByVal ColumnName As String) As Decimal
        Dim sum As Decimal = 0
        Dim row As DataRow
        For Each row In dt.Rows
            ' Cells that fail IsNumeric, such as DBNull or text, add nothing. Example: cells 2,
            ' "x" and 3.5 sum to 5.5.
            If IsNumeric(row.Item(ColumnName)) Then
                sum = sum + CDec(row.Item(ColumnName))
            End If
        Next
        Return sum
    End Function

    Public Function ConvertDatatableToHTML(ByRef dt As Data.DataTable) As String

        Dim sb As New Text.StringBuilder
        sb.AppendLine("<html><body><table border='1' cellpadding='2' cellspacing='2'>")
        sb.AppendLine("<tr>")
        Dim col As DataColumn
        For Each col In dt.Columns
            sb.AppendLine("<td valign='middle'>" & col.ColumnName & "</td>")
        Next
        Dim row As DataRow
        For Each row In dt.Rows
            sb.AppendLine("<tr>")
            For Each col In dt.Columns
                sb.AppendLine("<td valign='middle'>" & row.Item(col.ColumnName) & "</td>")
            Next
            sb.AppendLine("</tr>")
        Next
        sb.AppendLine("</table></body></html>")
        Return sb.ToString

    End Function
    Public Function LINQResultToDataTable(Of T)(ByVal Linqlist As IEnumerable(Of T)) As DataTable

        ' Create a new Table.
        Dim dt As New DataTable()
        ' DataTable.Columns
        Dim pi As Reflection.PropertyInfo() = Nothing

        ' Nothing and an empty sequence both return a table with no columns and no rows.
        If Linqlist Is Nothing Then
            Return dt
        Else
            For Each item As T In Linqlist
                ' Initialize Columns
                If pi Is Nothing Then
                    pi = item.[GetType]().GetProperties()
                    For Each p As Reflection.PropertyInfo In pi
                        Dim propType As Type = p.PropertyType
                        ' A DataColumn cannot hold a Nullable type, so Integer? becomes an Int32
                        ' column and null values are stored as DBNull below.
                        If propType.IsGenericType AndAlso propType.GetGenericTypeDefinition() Is GetType(Nullable(Of)) Then
                            propType = propType.GetGenericArguments()(0)
                        End If
                        dt.Columns.Add(New DataColumn(p.Name, propType))
                    Next
                End If
                Dim dr As DataRow = dt.NewRow()
                For Each p As Reflection.PropertyInfo In pi
                    dr(p.Name) = If(p.GetValue(item, Nothing) Is Nothing, DBNull.Value, p.GetValue(item, Nothing))
                Next
                dt.Rows.Add(dr)
            Next

            Return dt
        End If

    End Function
End Class
