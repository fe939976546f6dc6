Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.MailFuze
Imports Newtonsoft.Json.Linq

Public Class MailingCostTests

    ' Job 7: a Rent Manager letter is merged for the first recipient and measured, then priced at
    ' Click2Mail for every recipient, plus the service's margin per recipient for the document
    ' class, its confirmation of mailing and the enclosure (0.25 + 0.10 + 0.05 in database/schema.sql)
    ' and the processing fee. Click2Mail's rates (stubs/Hosts/appsettings.json) make a one-page
    ' first-class simplex piece 0.35 + 0.12 + 0.69 = 1.16, and the enclosure 0.15 a piece.
    <Fact>
    Public Sub RentManagerLetterIsPricedWithTheServiceMargin()
        Dim template = PostRentManager("LetterTemplates", New JObject From {{"Name", "Cost notice"}, {"LetterTemplateType", "Tenant"}, {"Body", "Dear {{FirstName}},\nYour rent is due."}})
        Dim recipients = Enumerable.Range(1, 2).Select(
            Function(i) New LetterRecipients With {.LetterRecipientID = PostRentManager("Tenants", New JObject From {{"FirstName", $"Cost{i}"}, {"LastName", "Tenant"}})("TenantID")}).ToList()

        Dim mail As New Mail
        Dim letterInfo = mail.GetRentManagerLetterInfo(Blobs(), SqlConnectionString, RentManagerRestUrl, RentManagerApiToken,
            template("LetterTemplateID"), LetterPartType.FullLetter, 1, True, recipients)
        Assert.Equal((0, 1), (letterInfo.ReturnCode, CInt(letterInfo.DocumentPageCount)))
        Assert.False(letterInfo.DocumentNeedsResize)

        Dim estimate = mail.GetMailingCostEstimate(SqlConnectionString, C2MUrl, C2MUserName, C2MUserPassword, letterInfo.DocumentPageCount, recipients,
            1, "Letter 8.5 x 11", "Address on Separate Page", "Next Day", "#10 Double Window", "Black and White", "White 24#",
            "Printing One side", "First Class", "Invoice", True, 1, "#9 Single Window", True)

        Assert.Equal(0, estimate.ReturnCode)
        Assert.Equal(Math.Round((2 * 1.16D + 2 * 0.15D + 2 * 0.4D) * Mail.PaymentProcessingFee, 2), estimate.TotalCost)
        Assert.Equal(Math.Round((1.16D + 0.15D + 0.4D) * Mail.PaymentProcessingFee, 2), estimate.PerRecipientCost)
    End Sub

    ' A fixed letter is read from blob storage and measured against its document class: an A4
    ' file is flagged for resizing to the class's 8.5 x 11.
    <Fact>
    Public Async Function FixedLetterIsMeasuredFromBlobStorage() As Task
        Dim blob = $"fixed/{Guid.NewGuid()}.pdf"
        Await SaveBlob("letters", blob, MakePdf(3, 595, 842))
        Dim mail As New Mail

        Dim info = Await mail.GetFixedLetterInfo(Blobs(), SqlConnectionString, New DownloadBlobRequest("letters", blob), 1, True)

        Assert.Equal((0, 3, True), (info.ReturnCode, CInt(info.DocumentPageCount), info.DocumentNeedsResize))
    End Function

    ' Each failure stops the estimate with its own code: no recipients -4 (before any call to Rent
    ' Manager), a fixed letter not in storage -1, a document class with no row -3.
    <Fact>
    Public Async Function EstimateFailuresGiveTheirCodes() As Task
        Dim mail As New Mail
        Dim noRecipients = mail.GetRentManagerLetterInfo(Blobs(), SqlConnectionString, "http://127.0.0.1:9", RentManagerApiToken, 1,
            LetterPartType.FullLetter, 1, True, New List(Of LetterRecipients))
        Dim missing = Await mail.GetFixedLetterInfo(Blobs(), New DownloadBlobRequest("letters", $"fixed/{Guid.NewGuid()}.pdf"), True)
        Dim unknownClass = mail.GetAlvinexMargin(SqlConnectionString, "No such class")

        Assert.Equal({-4, -1, -3}, {noRecipients.ReturnCode, missing.ReturnCode, unknownClass.ReturnCode})
    End Function

End Class
