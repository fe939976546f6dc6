' A Json.NET converter writes a DataTable as one JSON array. The first element maps each column
' name to its .NET type's full name, and one object per row follows. ReadJson rebuilds the columns
' from that header element, checked by ResolveColumnType, then converts each later element's
' values to those column types, so column types survive a round trip.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data

Public Class CustomDataTableConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        ' The exact Type comparison means only DataTable itself is handled, not derived table
        ' types.
        Return objectType Is GetType(DataTable)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
        Dim dt As DataTable = CType(value, DataTable)
        Dim typeMapping As JObject = New JObject()

        For Each col As DataColumn In dt.Columns
            ' Two columns give a header such as {"ID":"System.Int32","Name":"System.String"}.
            typeMapping.Add(col.ColumnName, col.DataType.FullName)
        Next

        Dim arr As JArray = New JArray()
        arr.Add(typeMapping)

        For Each row As DataRow In dt.Rows
            Dim obj As JObject = New JObject()

            For Each col As DataColumn In dt.Columns
                obj.Add(col.ColumnName, JToken.FromObject(row(col)))
            Next

            arr.Add(obj)
        Next

        arr.WriteTo(writer)
    End Sub

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
        Dim arr As JArray = JArray.Load(reader)
        Dim firstObject As JObject = arr.First
        Dim dt As DataTable = New DataTable()

        For Each prop As JProperty In firstObject.Properties()
            ' The header must be the array's first element because it alone defines the columns.
            dt.Columns.Add(prop.Name, ResolveColumnType(CStr(prop.Value)))
        Next

        For Each item In arr.Skip(1)
            Dim obj As JObject = CType(item, JObject)
            Dim row As DataRow = dt.NewRow()

            For Each col As DataColumn In dt.Columns
                ' A JSON null is skipped, leaving the cell at the new row's default value.
                If obj(col.ColumnName).Type <> JTokenType.Null Then
                    row(col) = obj(col.ColumnName).ToObject(col.DataType)
                End If
            Next

            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    Private Shared Function ResolveColumnType(ByVal typeName As String) As Type
        ' Passing True makes an unknown type name throw instead of returning Nothing.
        Dim t As Type = Type.GetType(typeName, True)
        ' Types with a primitive type code, such as Int32, String, DateTime and Decimal, pass this
        ' check. Object-coded types pass only if they are Guid, TimeSpan, DateTimeOffset or byte
        ' arrays, so a header naming System.Object is rejected.
        If Type.GetTypeCode(t) = TypeCode.Object AndAlso
           t IsNot GetType(Guid) AndAlso
           t IsNot GetType(TimeSpan) AndAlso
           t IsNot GetType(DateTimeOffset) AndAlso
           t IsNot GetType(Byte()) Then
            Throw New JsonSerializationException("Unsupported column type: " & typeName)
        End If
        Return t
    End Function
End Class
