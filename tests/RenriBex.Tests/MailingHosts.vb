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

    Public ReadOnly HostsBaseUrl As String = Setting("ALVINEX_HOSTS_URL", "http://127.0.0.1:5080").TrimEnd("/"c)
    Public ReadOnly SqlConnectionString As String = Setting("ALVINEX_SQL", "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True")
    Public ReadOnly BlobConnection As String = Setting("ALVINEX_BLOB", "DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==;BlobEndpoint=http://127.0.0.1:10000/devstoreaccount1;")

    Public ReadOnly Property RentManagerRestUrl As String = HostsBaseUrl & "/rentmanager"
    Public Const RentManagerApiToken As String = "rm-test-token|1"
    Public ReadOnly Property C2MUrl As String = HostsBaseUrl & "/click2mail"
    Public Const C2MUserName As String = "c2m-test"
    Public Const C2MUserPassword As String = "c2m-test-password"
    Public ReadOnly Property C2MAuth As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(C2MUserName & ":" & C2MUserPassword))

    Private ReadOnly Http As New HttpClient

    ''' <summary>The containers the mailing code writes to, made once, as the service has them.</summary>
    Private ReadOnly Containers As New Lazy(Of BlobServiceClient)(
        Function()
            Dim client As New BlobServiceClient(BlobConnection)
            For Each name In {"working", "uploads", "sending", "letters", "preview", "mailings"}
                client.GetBlobContainerClient(name).CreateIfNotExists()
            Next
            Return client
        End Function)

    Public Function Blobs() As IBlobService
        Return New BlobService(Containers.Value)
    End Function

    ''' <summary>Blank pages of the given size in points (Letter is 612 x 792, A4 595 x 842), restricted by an owner password if one is given.</summary>
    Public Function MakePdf(pages As Integer, Optional width As Double = 612, Optional height As Double = 792, Optional ownerPassword As String = Nothing) As Byte()
        Using doc As New PdfDocument, ms As New System.IO.MemoryStream
            If ownerPassword IsNot Nothing Then doc.SecuritySettings.OwnerPassword = ownerPassword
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

    ''' <summary>Reads a list from the Rent Manager stand-in.</summary>
    Public Function GetRentManager(path As String) As JArray
        Using request As New HttpRequestMessage(HttpMethod.Get, $"{RentManagerRestUrl}/{path}")
            request.Headers.Add("X-RM12Api-ApiToken", RentManagerApiToken.Split("|"c)(0))
            Using response = Http.Send(request)
                Dim text = response.Content.ReadAsStringAsync().Result
                Assert.True(response.IsSuccessStatusCode, text)
                Return JArray.Parse(text)
            End Using
        End Using
    End Function

    ''' <summary>Stores a record in the Rent Manager stand-in and hands back what it saved (with its new id).</summary>
    Public Function PostRentManager(resource As String, record As JObject) As JObject
        Using request As New HttpRequestMessage(HttpMethod.Post, $"{RentManagerRestUrl}/{resource}")
            request.Headers.Add("X-RM12Api-ApiToken", RentManagerApiToken.Split("|"c)(0))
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

    ''' <summary>
    ''' Mails a letter to one recipient at the Click2Mail stand-in through the project's own calls, in
    ''' the order C2MSingleApi.runComplete makes them (document, address list, job, submit), and hands
    ''' back the submitted job's id.
    ''' </summary>
    Public Function SubmitC2MJob(pdf As Byte(), firstName As String, lastName As String, street As String, city As String, state As String, zip As String,
                                 Optional mailClass As String = "First Class", Optional clientUniqueID As String = "Client") As Integer
        Dim name = $"Project={clientUniqueID};Document=Notice;Recipient={firstName} {lastName}"
        Dim file = System.IO.Path.GetTempFileName()
        System.IO.File.WriteAllBytes(file, pdf)
        Dim document = New C2MDocument.document().CreateDocument(C2MUrl, C2MAuth, name, "Letter 8.5 x 11", "pdf", file, True)
        Assert.Equal(0, document.Click2MailStatus)
        Dim list = New C2MAddressList.addressList().CreateAddressList(C2MUrl, C2MAuth, name, firstName, lastName, street, "", "", city, state, zip)
        Assert.Equal(3, list.Click2MailStatus)
        Dim job = New C2MJob.job().CreateJob(C2MUrl, C2MAuth, "Letter 8.5 x 11", "Address on Separate Page", "Next Day", "#10 Double Window",
            "Black and White", "White 24#", "Printing One side", mailClass, document.Click2MailID, list.Click2MailID, 0,
            "Sunrise Property Management", "", "100 Main St", "", "Springfield", "IL", "62701", 1)
        Assert.Equal(0, job.Click2MailStatus)
        Dim submitted = New C2MJob.job().SubmitJob(C2MUrl, C2MAuth, job.Click2MailID, "Invoice")
        Assert.Equal(0, submitted.Click2MailStatus)
        Return job.Click2MailID
    End Function

    ''' <summary>The tracking number the mail house gave the job's piece (IMB or IMPB), read from its tracking reply.</summary>
    Public Function C2MTrackingNumber(jobId As Integer, trackingType As String) As String
        Using request As New HttpRequestMessage(HttpMethod.Get, $"{C2MUrl}/molpro/jobs/{jobId}/tracking?trackingType={trackingType}")
            request.Headers.Add("Authorization", "Basic " & C2MAuth)
            Using response = Http.Send(request)
                Dim xml = System.Xml.Linq.XDocument.Parse(response.Content.ReadAsStringAsync().Result)
                Return xml.Descendants("barCode").First().Value
            End Using
        End Using
    End Function

    ''' <summary>A send-mail row for the job as SendMail keeps it, so the job's location and send date can be found.</summary>
    Public Function RecordSendMail(jobId As Integer, locationId As Integer, createdOn As DateTime, Optional externalRecipientID As String = Nothing,
                                   Optional source As SendMail.SendMailSource = SendMail.SendMailSource.RentManagerTenant) As Guid
        Dim sendMailId = Guid.NewGuid()
        Using connection As New Microsoft.Data.SqlClient.SqlConnection(SqlConnectionString), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = "INSERT INTO SendMail (ID, ClientID, LocationID, CreatedOn) VALUES (@ID, 1, @LocationID, @CreatedOn)"
            command.Parameters.AddWithValue("@ID", sendMailId)
            command.Parameters.AddWithValue("@LocationID", locationId)
            command.Parameters.AddWithValue("@CreatedOn", createdOn)
            command.ExecuteNonQuery()
        End Using
        Call New C2MJobHelper().SaveJob(SqlConnectionString, jobId, Guid.NewGuid(), externalRecipientID, Alvinex.Core.Common.Application.MailFuze, source, sendMailId, "user-1", 1)
        Return sendMailId
    End Function

End Module
