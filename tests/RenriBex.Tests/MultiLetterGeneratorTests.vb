Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Newtonsoft.Json.Linq

Public Class MultiLetterGeneratorTests

    ' Job 8: each recipient's letter is a one-page Rent Manager letter followed by a two-page A4
    ' fixed file; the fixed file is rescaled to Letter, the Rent Manager part padded to an even
    ' count, the parts merged into one blob per recipient in the target container, and all
    ' letters merged into one file for the transaction.
    <Fact>
    Public Async Function LettersPerRecipientAreMergedWithEvenPageCounts() As Task
        Dim template = PostRentManager("LetterTemplates", New JObject From {{"Name", "Lease notice"}, {"LetterTemplateType", "Tenant"}, {"Body", "Dear {{FirstName}},\nPlease read the enclosed notice."}})
        Dim recipients = Enumerable.Range(1, 2).Select(
            Function(i) New RentManagerExtendedLetterRecipients With {
                .RecipientID = Guid.NewGuid(), .FirstName = $"Multi{i}", .LastName = "Tenant",
                .LetterRecipientID = PostRentManager("Tenants", New JObject From {{"FirstName", $"Multi{i}"}, {"LastName", "Tenant"}})("TenantID")}).ToList()
        Dim fixedFile = Await UploadAttachment(MakePdf(2, 595, 842))
        Dim parts = {
            New LetterPart With {.Type = LetterPartType.RentManager, .LetterTemplate = template("LetterTemplateID")},
            New LetterPart With {.Type = LetterPartType.FixedLetter, .FixedFileId = fixedFile}}
        Dim constraints As New DocumentDimensionsConstraints With {.ValidDocumentDimensions = False, .ResizePermitted = True}
        Dim transaction = Guid.NewGuid()
        Dim createdOn = New DateTime(2026, 3, 4)

        Dim generator As New MultiLetterGenerator(Of RentManagerExtendedLetterRecipients)(Blobs(), Nothing, RentManagerUrl, RentManagerToken,
            transaction, parts, constraints, "letters", createdOn, recipients)
        Dim results = Await generator.Run(True, New EnsureEvenPageCountOptions With {.EnsureEvenPageCount = True})

        Assert.Equal(recipients.OrderBy(Function(r) r.RecipientID), results.Keys)
        For Each result In results.Values
            Assert.True(result.IsSuccess, result.Message)
            Assert.Equal(("letters", $"2026/03/04/{result.Value.FileName}"), (result.Value.Container, result.Value.Blob))
            Dim letter = Await ReadBlob("letters", result.Value.Blob)
            Assert.Equal(4, PageCount(letter))
            Assert.Equal(4, result.Value.PageCount)
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(letter)
                Assert.All(pdf.GetPages(), Sub(p) Assert.Equal((612.0, 792.0), (Math.Round(p.Width), Math.Round(p.Height))))
                Assert.Contains("Please read the enclosed notice.", String.Join(" ", pdf.GetPage(1).GetWords().Select(Function(w) w.Text)))
            End Using
        Next
        Assert.Equal(8, PageCount(Await ReadBlob("letters", $"{transaction}.pdf")))
    End Function

End Class
