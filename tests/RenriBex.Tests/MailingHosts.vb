Imports System.Net.Http
Imports System.Text
Imports Alvinex.Core.BlobStorage
Imports Azure.Storage.Blobs
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf

''' <summary>
''' The hosts the mailing tests run against (stubs/Hosts, the SQL Server stand-in, Azurite), read from
''' the variables of TEST-SETTINGS with their 127.0.0.1 defaults, and the data the tests put in them.
''' </summary>
Friend Module MailingHosts

    Private Function Setting(name As String, fallback As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function

    Public ReadOnly HostsUrl As String = Setting("ALVINEX_HOSTS_URL", "http://127.0.0.1:5080").TrimEnd("/"c)
    Public ReadOnly SqlConnection As String = Setting("ALVINEX_SQL", "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True")
    Public ReadOnly BlobConnection As String = Setting("ALVINEX_BLOB", "DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==;BlobEndpoint=http://127.0.0.1:10000/devstoreaccount1;")

    Public ReadOnly Property RentManagerUrl As String = HostsUrl & "/rentmanager"
    Public Const RentManagerToken As String = "rm-test-token|1"
    Public ReadOnly Property C2MUrl As String = HostsUrl & "/click2mail"
    Public Const C2MUser As String = "c2m-test"
    Public Const C2MPassword As String = "c2m-test-password"
    Public ReadOnly Property C2MAuth As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(C2MUser & ":" & C2MPassword))

    Private ReadOnly Http As New HttpClient

    ''' <summary>The containers the mailing code writes to, made once, as the service has them.</summary>
    Private ReadOnly Containers As New Lazy(Of BlobServiceClient)(
        Function()
            Dim client As New BlobServiceClient(BlobConnection)
            For Each name In {"working", "uploads", "sending", "letters", "preview"}
                client.GetBlobContainerClient(name).CreateIfNotExists()
            Next
            Return client
        End Function)

    Public Function Blobs() As IBlobService
        Return New BlobService(Containers.Value)
    End Function

    ''' <summary>Blank pages of the given size in points (Letter is 612 x 792, A4 595 x 842).</summary>
    Public Function MakePdf(pages As Integer, Optional width As Double = 612, Optional height As Double = 792) As Byte()
        Using doc As New PdfDocument, ms As New System.IO.MemoryStream
            For i = 1 To pages
                Dim page = doc.AddPage()
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(width)
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(height)
            Next
            doc.Save(ms, False)
            Return ms.ToArray()
        End Using
    End Function

    Public Function PageCount(pdf As Byte()) As Integer
        Using doc = UglyToad.PdfPig.PdfDocument.Open(pdf)
            Return doc.NumberOfPages
        End Using
    End Function

    Public Function PdfText(pdf As Byte()) As String
        Using doc = UglyToad.PdfPig.PdfDocument.Open(pdf)
            Return String.Join(vbLf, doc.GetPages().Select(Function(p) String.Join(" ", p.GetWords().Select(Function(w) w.Text))))
        End Using
    End Function

    Public Async Function SaveBlob(container As String, blob As String, bytes As Byte()) As Task
        Await Blobs().SaveAsync(New SaveBlobStreamRequest(New System.IO.MemoryStream(bytes), container, blob, "application/pdf"))
    End Function

    Public Async Function ReadBlob(container As String, blob As String) As Task(Of Byte())
        Using response = Await Blobs().DownloadAsync(New DownloadBlobRequest(container, blob)), ms As New System.IO.MemoryStream
            Await response.Content.CopyToAsync(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Stores a record in the Rent Manager stand-in and hands back what it saved (with its new id).</summary>
    Public Function PostRentManager(resource As String, record As JObject) As JObject
        Using request As New HttpRequestMessage(HttpMethod.Post, $"{RentManagerUrl}/{resource}")
            request.Headers.Add("X-RM12Api-ApiToken", RentManagerToken.Split("|"c)(0))
            request.Content = New StringContent(record.ToString(), Encoding.UTF8, "application/json")
            Using response = Http.Send(request)
                Dim text = response.Content.ReadAsStringAsync().Result
                Assert.True(response.IsSuccessStatusCode, text)
                Dim saved = JToken.Parse(text)
                Return If(TypeOf saved Is JArray, CType(saved(0), JObject), CType(saved, JObject))
            End Using
        End Using
    End Function

    ''' <summary>Puts a PDF where the service keeps uploaded attachments (uploads/{id}/ with its meta.json) and hands back its id.</summary>
    Public Async Function UploadAttachment(pdf As Byte()) As Task(Of Guid)
        Dim id = Guid.NewGuid()
        Dim meta = New JObject From {{"FileGuid", id}, {"FileName", "letter.pdf"}, {"FileNameWithoutExtension", "letter"}, {"FileType", "pdf"}, {"FileSize", pdf.Length}, {"ContentType", "application/pdf"}}
        Await Blobs().SaveAsync(New SaveBlobStreamRequest(New System.IO.MemoryStream(Encoding.UTF8.GetBytes(meta.ToString())), "uploads", $"{id}/meta.json", "application/json"))
        Await SaveBlob("uploads", $"{id}/letter.pdf", pdf)
        Return id
    End Function

End Module
