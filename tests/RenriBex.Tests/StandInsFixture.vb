Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports MySqlConnector
Imports Newtonsoft.Json.Linq

''' <summary>
''' Addresses of the stand-ins from the test settings (ALVINEX_HOSTS_URL, ALVINEX_SQL, ALVINEX_RMDB, with their
''' 127.0.0.1 defaults), and the few calls the tests use to put their own data into them.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public ReadOnly HostsUrl As String = Setting("ALVINEX_HOSTS_URL", "http://127.0.0.1:5080").TrimEnd("/"c)
    Public ReadOnly Sql As String = Setting("ALVINEX_SQL", "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True")
    Public ReadOnly RmDb As String = Setting("ALVINEX_RMDB", "Server=127.0.0.1;Port=3306;Database=rentmanager;User ID=rentmanager;Password=rentmanager")
    ''' <summary>The token stubs/Hosts/appsettings.json lets in (RentManager:Tokens).</summary>
    Public ReadOnly Token As String = Setting("ALVINEX_RM_TOKEN", "rm-test-token")
    Public ReadOnly Blob As String = Setting("ALVINEX_BLOB", "DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==;BlobEndpoint=http://127.0.0.1:10000/devstoreaccount1;")
    ''' <summary>DbBridge client 1 and its token in stubs/Hosts/appsettings.json (DbBridge:Clients).</summary>
    Public ReadOnly DbBridgeToken As String = Setting("ALVINEX_DBBRIDGE_TOKEN", "dbbridge-test-token")
    Public ReadOnly Property RestURL As String
        Get
            Return HostsUrl & "/rentmanager"
        End Get
    End Property

    Private ReadOnly _http As New HttpClient()
    ' Keys in the databases outlive a run; each run starts from its own range (the second it started, in a 23-day cycle).
    Private _nextId As Integer = CInt(DateTime.UtcNow.Ticks \ TimeSpan.TicksPerSecond Mod 2000000) * 1000

    Private Shared Function Setting(name As String, fallback As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function

    Public Function NewId() As Integer
        Return Interlocked.Increment(_nextId)
    End Function

    ''' <summary>Stores an object in the Rent Manager stand-in and returns it as saved (with its new ids).</summary>
    Public Function Post(resource As String, item As Object) As JObject
        Dim body = If(TypeOf item Is String, CStr(item), JToken.FromObject(item).ToString())
        Using request As New HttpRequestMessage(HttpMethod.Post, RestURL & "/" & resource)
            request.Headers.Add("X-RM12Api-ApiToken", Token)
            request.Content = New StringContent(body, Encoding.UTF8, "application/json")
            Using response = _http.Send(request)
                Dim text = response.Content.ReadAsStringAsync().Result
                If Not response.IsSuccessStatusCode Then Throw New InvalidOperationException($"POST {resource}: {text}")
                Dim saved = JToken.Parse(text)
                Return If(TypeOf saved Is JArray, CType(saved(0), JObject), CType(saved, JObject))
            End Using
        End Using
    End Function

    Public Function [Get](path As String) As JToken
        Using request As New HttpRequestMessage(HttpMethod.Get, RestURL & "/" & path)
            request.Headers.Add("X-RM12Api-ApiToken", Token)
            Using response = _http.Send(request)
                Return JToken.Parse(response.Content.ReadAsStringAsync().Result)
            End Using
        End Using
    End Function

    ''' <summary>Runs one statement on the Rent Manager database, values as @p0, @p1, ...</summary>
    Public Sub RmDbExecute(statement As String, ParamArray values As Object())
        Using connection As New MySqlConnection(RmDb)
            connection.Open()
            Using command As New MySqlCommand(statement, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Runs one batch on the service's SQL Server database, values as @p0, @p1, ...; returns the first value.</summary>
    Public Function SqlExecute(statement As String, ParamArray values As Object()) As Object
        Using connection As New SqlConnection(Sql)
            connection.Open()
            Using command As New SqlCommand(statement, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    '''<summary>Stores bytes as a blob in the Azurite emulator and returns where they are.</summary>
    Public Function PutBlob(container As String, name As String, bytes As Byte()) As Alvinex.Core.BlobStorage.AzureFileDefinition
        Dim client = New Azure.Storage.Blobs.BlobServiceClient(Blob).GetBlobContainerClient(container)
        client.CreateIfNotExists()
        client.GetBlobClient(name).Upload(New BinaryData(bytes), overwrite:=True)
        Return New Alvinex.Core.BlobStorage.AzureFileDefinition(container, name, IO.Path.GetFileName(name), "application/pdf")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
    End Sub
End Class

<CollectionDefinition("StandIns")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
