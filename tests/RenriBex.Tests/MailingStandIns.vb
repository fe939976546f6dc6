Imports PdfSharp.Pdf

''' <summary>
''' Where the mailing tests find the stand-in hosts (TEST-SETTINGS: ALVINEX_HOSTS_URL, ALVINEX_SQL,
''' ALVINEX_BLOB, with their 127.0.0.1 defaults) and the Click2Mail account the Click2Mail stand-in knows.
''' </summary>
Friend Module MailingStandIns

    Friend Const C2MUser As String = "c2m-test"
    Friend Const C2MPassword As String = "c2m-test-password"
    Friend Const RentManagerToken As String = "rm-test-token"

    Private Function Setting(name As String, fallback As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function

    Friend ReadOnly Property HostsUrl As String =
        Setting("ALVINEX_HOSTS_URL", "http://127.0.0.1:5080").TrimEnd("/"c)

    Friend ReadOnly Property SqlConnection As String =
        Setting("ALVINEX_SQL", "Server=127.0.0.1,14330;Database=Alvinex;User ID=sa;Password=standin;Encrypt=False;TrustServerCertificate=True")

    Friend ReadOnly Property BlobConnection As String = Setting("ALVINEX_BLOB", "UseDevelopmentStorage=true")

    ''' <summary>Click2Mail's RestURL: the client adds "/molpro" and the batch API "/v1/batches".</summary>
    Friend ReadOnly Property C2MRestUrl As String = HostsUrl & "/click2mail"

    Friend ReadOnly Property C2MAuthInfo As String =
        Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(C2MUser & ":" & C2MPassword))

    Friend ReadOnly Property RentManagerUrl As String = HostsUrl & "/rentmanager"

    ''' <summary>A Letter-size PDF of the given number of pages, written to a temporary file.</summary>
    Friend Function LetterPdf(pages As Integer) As String
        Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"mailing-{Guid.NewGuid():N}.pdf")
        Using doc As New PdfDocument()
            For i = 1 To pages
                Dim page = doc.AddPage()
                page.Width = PdfSharp.Drawing.XUnit.FromInch(8.5)
                page.Height = PdfSharp.Drawing.XUnit.FromInch(11)
            Next
            doc.Save(path)
        End Using
        Return path
    End Function

    ''' <summary>The mail-house options of a plain first-class letter, as the look-up lists name them.</summary>
    Friend Function LetterRequest() As SendMailRequestBase
        Return New SendMailRequestBase With {
            .DocumentClass = 1, .DocumentClassText = "Letter 8.5 x 11",
            .Layout = 1, .LayoutText = "Address on First Page",
            .ProductionTime = 1, .ProductionTimeText = "Next Day",
            .Envelope = 1, .EnvelopeText = "#10 Double Window",
            .Color = 1, .ColorText = "Black and White",
            .PaperType = 1, .PaperTypeText = "White 24#",
            .PrintOption = 2, .PrintOptionText = "Printing One side",
            .MailClass = 1, .MailClassText = "First Class",
            .PaymentTypeName = "Invoice"}
    End Function

    Friend Function Recipient(first As String, last As String, street As String, Optional zip As String = "97201") As LetterRecipients
        Return New LetterRecipients With {
            .RecipientID = Guid.NewGuid(), .FirstName = first, .LastName = last,
            .Street1 = street, .City = "Portland", .State = "OR", .ZIP = zip}
    End Function

End Module
