' Tests MultiLetterGenerator, which builds one letter PDF per recipient from letter parts and
' stores each one in a dated folder of the target container. The first test combines a Rent
' Manager letter with a fixed A4 file and checks rescaling, even-page padding and the merged
' transaction file. The second test splits one uploaded merge file among the recipients by page
' count. The third checks that a file id that was never uploaded fails each recipient instead of
' ending the run. Results come back as a SortedDictionary keyed by recipient, each holding a
' result with IsSuccess, Message and the stored file's container, blob and page count.
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports System.IO
Imports Newtonsoft.Json.Linq

Public Class MultiLetterGeneratorTests

    ' Job 8: each recipient's letter is a one-page Rent Manager letter followed by a two-page A4
    ' fixed file; the fixed file is rescaled to Letter, the Rent Manager part padded to an even
    ' count, the parts merged into one blob per recipient in the target container, and all
    ' letters merged into one file for the transaction.
    <Fact>
    Public Async Function LettersPerRecipientAreMergedWithEvenPageCounts() As Task
        ' The body's {{FirstName}} placeholder is filled per tenant. The sentence after it is what
        ' the assertion on page 1 looks for.
        Dim template = PostRentManager("LetterTemplates", New JObject From {{"Name", "Lease notice"}, {"LetterTemplateType", "Tenant"}, {"Body", "Dear {{FirstName}},\nPlease read the enclosed notice."}})
        ' Each recipient is backed by a real tenant, and the new TenantID is used as
        ' LetterRecipientID so Rent Manager can run the template for that tenant.
        Dim recipients = Enumerable.Range(1, 2).Select(
            Function(i) New RentManagerExtendedLetterRecipients With {
                .RecipientID = Guid.NewGuid(), .FirstName = $"Multi{i}", .LastName = "Tenant",
                .LetterRecipientID = PostRentManager("Tenants", New JObject From {{"FirstName", $"Multi{i}"}, {"LastName", "Tenant"}})("TenantID")}).ToList()
        ' Two pages of 595 x 842 points, which is A4 portrait. The assertions expect them rescaled
        ' to 612 x 792 points, which is US Letter.
        Dim fixedFile = Await UploadAttachment(MakePdf(2, 595, 842))
        Dim parts = {
            New LetterPart With {.Type = LetterPartType.RentManager, .LetterTemplate = template("LetterTemplateID")},
            New LetterPart With {.Type = LetterPartType.FixedLetter, .FixedFileId = fixedFile}}
        ' Dimensions are marked invalid but resizing is permitted, so the generator is expected to
        ' rescale the fixed file rather than fail.
        Dim constraints As New DocumentDimensionsConstraints With {.ValidDocumentDimensions = False, .ResizePermitted = True}
        Dim transaction = Guid.NewGuid()
        ' The creation date picks the blob folder, 2026/03/04, which the assertion on each blob
        ' path checks.
        Dim createdOn = New DateTime(2026, 3, 4)

        Dim generator As New MultiLetterGenerator(Of RentManagerExtendedLetterRecipients)(Blobs(), Nothing, RentManagerRestUrl, RentManagerApiToken,
            transaction, parts, constraints, "letters", createdOn, recipients)
        ' With even page counts on, the one-page Rent Manager letter is padded to 2 pages; adding
        ' the fixed file's 2 pages gives the 4 pages asserted per recipient.
        Dim results = Await generator.Run(True, New EnsureEvenPageCountOptions With {.EnsureEvenPageCount = True})

        ' The keys come back sorted, and their order matches the recipients ordered by
        ' RecipientID.
        Assert.Equal(recipients.OrderBy(Function(r) r.RecipientID), results.Keys)
        For Each result In results.Values
            Assert.True(result.IsSuccess, result.Message)
            ' Each letter is stored in the "letters" container under the creation date folder,
            ' with the result's FileName as the last part of the path.
            Assert.Equal(("letters", $"2026/03/04/{result.Value.FileName}"), (result.Value.Container, result.Value.Blob))
            Dim letter = Await ReadBlob("letters", result.Value.Blob)
            Assert.Equal(4, PageCount(letter))
            Assert.Equal(4, result.Value.PageCount)
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(letter)
                ' Page sizes are rounded because PdfPig reports them as doubles; 612 x 792 is
                ' Letter in points.
                Assert.All(pdf.GetPages(), Sub(p) Assert.Equal((612.0, 792.0), (Math.Round(p.Width), Math.Round(p.Height))))
                Assert.Contains("Please read the enclosed notice.", String.Join(" ", pdf.GetPage(1).GetWords().Select(Function(w) w.Text)))
            End Using
        Next
        ' The transaction's combined file is named after the transaction id at the container root:
        ' 2 recipients of 4 pages each make 8 pages.
        Assert.Equal(8, PageCount(Await ReadBlob("letters", $"{transaction}.pdf")))
    End Function

    ' A merge file holds every recipient's letter in recipient order; it is split evenly, and
    ' when its pages do not divide among the recipients every recipient fails.
    <Fact>
    Public Async Function MergeFileIsSplitAmongTheRecipientsInOrder() As Task
        Dim recipients = Enumerable.Range(1, 2).Select(Function(i) New RentManagerExtendedLetterRecipients With {.RecipientID = Guid.NewGuid(), .LastName = $"Merge{i}"}).ToList()
        Dim constraints As New DocumentDimensionsConstraints With {.ValidDocumentDimensions = True}
        ' Each call builds a new generator with a fresh transaction id over the same recipients.
        ' Run(False, Nothing) turns even-page padding off, so page counts come only from the
        ' split.
        Dim run = Async Function(file As Byte()) As Task(Of SortedDictionary(Of RentManagerExtendedLetterRecipients, Alvinex.Core.Models.Common.MailFuzeResult))
                      Dim part As New LetterPart With {.Type = LetterPartType.MergeFile, .IsMergeFile = True, .FixedFileId = Await UploadAttachment(file)}
                      Return Await New MultiLetterGenerator(Of RentManagerExtendedLetterRecipients)(Blobs(), Nothing, RentManagerRestUrl, RentManagerApiToken,
                          Guid.NewGuid(), {part}, constraints, "letters", New DateTime(2026, 3, 5), recipients).Run(False, Nothing)
                  End Function
        ' Two Letter pages for the first recipient, then two shorter ones for the second.
        Dim mergeFile As Byte()
        ' PdfSharp builds four pages of heights 792, 792, 700 and 700 points, so each recipient's
        ' share can be told apart by page height.
        Using doc As New PdfSharp.Pdf.PdfDocument, ms As New MemoryStream
            For Each height In {792, 792, 700, 700}
                doc.AddPage().Height = PdfSharp.Drawing.XUnit.FromPoint(height)
            Next
            ' The False argument leaves the MemoryStream open, so ToArray can read it inside the
            ' Using block.
            doc.Save(ms, False)
            mergeFile = ms.ToArray()
        End Using

        Dim split = Await run(mergeFile)
        ' Three pages for two recipients leave a remainder of 1, which the assertion below expects
        ' to fail every recipient.
        Dim unbalanced = Await run(MakePdf(3))

        For Each addressee As RentManagerExtendedLetterRecipients In recipients
            Dim result = split(addressee)
            Assert.True(result.IsSuccess, result.Message)
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(Await ReadBlob("letters", result.Value.Blob))
                ' The pages are handed out in list order: the first recipient gets pages 1 to 2
                ' (792 points) and the second gets pages 3 to 4 (700 points).
                Assert.Equal(If(addressee Is recipients(0), {792.0, 792.0}, {700.0, 700.0}), pdf.GetPages().Select(Function(p) Math.Round(p.Height)))
            End Using
        Next
        ' Every recipient carries the same mismatch message, not only the one that would get the
        ' odd page.
        Assert.All(unbalanced.Values, Sub(r) Assert.Equal((False, "Page count mismatch; The number of pages / recipient in the merge file don't balance."), (r.IsSuccess, r.Message)))
    End Function

    ' A fixed file or merge file that was never uploaded fails every recipient with the copy error
    ' instead of stopping the run.
    <Fact>
    Public Async Function UnknownFixedFileFailsEachRecipient() As Task
        Dim recipients = Enumerable.Range(1, 2).Select(Function(i) New RentManagerExtendedLetterRecipients With {.RecipientID = Guid.NewGuid(), .LastName = $"Unknown{i}"}).ToList()
        Dim constraints As New DocumentDimensionsConstraints With {.ValidDocumentDimensions = True}

        ' Each part points to a fresh Guid that was never uploaded. Both the fixed-letter and
        ' merge-file paths are run against the same two recipients.
        For Each part In {New LetterPart With {.Type = LetterPartType.FixedLetter, .FixedFileId = Guid.NewGuid()},
                          New LetterPart With {.Type = LetterPartType.MergeFile, .IsMergeFile = True, .FixedFileId = Guid.NewGuid()}}
            Dim results = Await New MultiLetterGenerator(Of RentManagerExtendedLetterRecipients)(Blobs(), Nothing, RentManagerRestUrl, RentManagerApiToken,
                Guid.NewGuid(), {part}, constraints, "letters", New DateTime(2026, 3, 6), recipients).Run(False, Nothing)

            ' Both recipients still get an entry, so the missing file becomes a per-recipient
            ' failure instead of an exception from Run.
            Assert.Equal(2, results.Count)
            Assert.All(results.Values, Sub(r) Assert.StartsWith("Unable to copy ", r.Message))
        Next
    End Function

End Class
