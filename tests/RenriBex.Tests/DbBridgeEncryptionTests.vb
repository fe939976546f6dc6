' Checks the database bridge's encryption by round trips. A DataTable is written by
' CustomDataTableConverter, encrypted for a client and read back by DecryptDataTable. A column of
' a type the converter does not support is refused when read. A request is decrypted with the
' password recovered from the ClientKey header, and its ClientID must match that password.
Imports System.Text
Imports Newtonsoft.Json

Public Class DbBridgeEncryptionTests

    Private Const ClientID As Integer = 42

    Private Shared Function SampleTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Amount", GetType(Decimal))
        dt.Columns.Add("SentOn", GetType(Date))
        dt.Columns.Add("Key", GetType(Guid))
        ' Row one carries an apostrophe, a fractional decimal, a time of day and a non-empty Guid.
        dt.Rows.Add(1, "O'Brien", 12.5D, New Date(2024, 2, 29, 13, 45, 0), New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"))
        ' Row two holds a DBNull name, a zero amount, a midnight date and Guid.Empty, so nulls and
        ' default values must survive the round trip.
        dt.Rows.Add(2, DBNull.Value, 0D, New Date(2023, 12, 31), Guid.Empty)
        Return dt
    End Function

    ' The bridge answers with the table written by CustomDataTableConverter and encrypted for the
    ' client; DecryptDataTable must give back the same columns, types and cells.
    <Fact>
    Public Sub EncryptedTableReadsBackWithItsTypesAndNulls()
        Dim original = SampleTable()
        Dim json = JsonConvert.SerializeObject(original, New CustomDataTableConverter())
        ' DecryptDataTable takes Base64 text, so the encrypted bytes are encoded first.
        Dim cipher = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(json, ClientID))

        Dim result = DbBridgeSymmetricEncryption.DecryptDataTable(cipher, ClientID)

        Assert.Equal(original.Columns.Cast(Of DataColumn).Select(Function(c) (c.ColumnName, c.DataType)),
                     result.Columns.Cast(Of DataColumn).Select(Function(c) (c.ColumnName, c.DataType)))
        Assert.Equal(original.Rows.Count, result.Rows.Count)
        For r = 0 To original.Rows.Count - 1
            ' The arrays are compared cell by cell, so the null name passes only if it comes back
            ' as DBNull.Value.
            Assert.Equal(original.Rows(r).ItemArray, result.Rows(r).ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub ColumnOfUnsupportedTypeIsRefused()
        Dim dt As New DataTable
        dt.Columns.Add("Anything", GetType(Object))
        dt.Rows.Add(1)
        Dim json = JsonConvert.SerializeObject(dt, New CustomDataTableConverter())

        ' Writing the Object column succeeds, and only reading it back throws.
        Dim ex = Assert.Throws(Of JsonSerializationException)(Function() JsonConvert.DeserializeObject(Of DataTable)(json, New CustomDataTableConverter()))
        Assert.Contains("System.Object", ex.Message)
    End Sub

    ' The bridge reads the password from the ClientKey header the helper sends, and accepts the
    ' request only when its ClientID is the one that password stands for.
    <Fact>
    Public Sub RequestDecryptsWithThePasswordFromTheClientKeyHeader()
        ' The header is the Base64 of the encrypted client key, and that key is itself Base64 of
        ' the ASCII password.
        Dim clientKeyHeader = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(DbBridgeSymmetricEncryption.GetClientKey(ClientID)))
        Dim clientKey = DbBridgeSymmetricEncryption.DecryptData(Convert.FromBase64String(clientKeyHeader))
        Dim password = Encoding.ASCII.GetString(Convert.FromBase64String(clientKey))

        Dim request As New DbBridgeRequest With {.ClientID = ClientID, .Query = "select 1", .QueryType = QueryType.GetDataTable}
        Dim cipher = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(request, ClientID))
        Dim decrypted = DbBridgeSymmetricEncryption.DecryptDbBridgeRequestData(cipher, password)

        Assert.Equal(ClientID, decrypted.ClientID)
        Assert.Equal("select 1", decrypted.Query)

        ' The request claims client 43 but is encrypted with client 42's key, so it decrypts and
        ' then fails the ID check.
        Dim forged As New DbBridgeRequest With {.ClientID = ClientID + 1, .Query = "select 1"}
        Dim forgedCipher = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(forged, ClientID))
        Dim ex = Assert.Throws(Of ApplicationException)(Function() DbBridgeSymmetricEncryption.DecryptDbBridgeRequestData(forgedCipher, password))
        Assert.Equal("Mismatched client ID in request", ex.Message)
    End Sub

End Class
