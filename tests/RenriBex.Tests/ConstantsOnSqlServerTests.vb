Imports Alvinex.Core.Models.Settings
Imports Microsoft.Data.SqlClient

''' <summary>
''' Alvinex.Core's IxbeTixConstantsService.LoadConstants through RenriBex's PFDataSystem on the SQL Server stand-in
''' (stubs/SqlServer, schema database/schema.sql; ALVINEX_SQL, default 127.0.0.1:14330), on rows the test inserts.
''' </summary>
Public Class ConstantsOnSqlServerTests
    Private Shared ReadOnly Sql As String = If(Environment.GetEnvironmentVariable("ALVINEX_SQL"),
        "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True")

    Private Shared Sub SetLocationValue(clientID As Integer, locationID As Integer, code As String, value As String)
        Using connection As New SqlConnection(Sql)
            connection.Open()
            Using command As New SqlCommand("INSERT INTO ClientLocationConstant (ClientID, LocationID, ConstantCode, ConstantValue) VALUES (@p0, @p1, @p2, @p3)", connection)
                command.Parameters.AddWithValue("@p0", clientID)
                command.Parameters.AddWithValue("@p1", locationID)
                command.Parameters.AddWithValue("@p2", code)
                command.Parameters.AddWithValue("@p3", value)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Job 5: a value set for the client's location wins over the default, a value of another location does not, and
    ' system constants come with them.
    <Fact>
    Public Sub LoadConstantsReadsTheLocationsValuesDefaultsAndSystemConstants()
        Dim clientID = Random.Shared.Next(10_000_000, 90_000_000)
        SetLocationValue(clientID, 3, "VENDEFFMC", "4242")
        SetLocationValue(clientID, 3, "CCPRISMGMT", "-1")
        SetLocationValue(clientID, 4, "CTIDRC", "77")

        Dim constants = New IxbeTixConstantsService(New PFDataSystem()).LoadConstants(Sql, clientID, 3)

        Assert.Equal(4242, constants.AlvinexVendorID)
        Assert.True(constants.IsCCPropertyTheManagementCompany)
        Assert.Equal(0, constants.RentChargeTypeID)
        Assert.Equal("http://127.0.0.1:5080/rentmanager", constants.AlvinexRentManagerRestURL)
    End Sub
End Class
