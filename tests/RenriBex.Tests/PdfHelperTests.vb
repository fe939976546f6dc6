Imports System.IO
Imports Alvinex.Core.BlobStorage

Public Class PdfHelperTests

    ' Letters kept on disk are merged in order into one file and each keeps its own page count;
    ' an entry that failed earlier is left out. A letter restricted by an owner password is merged too.
    <Fact>
    Public Sub MergingLocalLettersSumsTheirPages()
        Dim folder = Directory.CreateTempSubdirectory("merge").FullName
        Dim files As IDictionary(Of LetterRecipients, PFResult(Of FileDefinition)) = New SortedDictionary(Of LetterRecipients, PFResult(Of FileDefinition))
        For Each pages In {2, 3, 4}
            Dim path = IO.Path.Combine(folder, $"{pages}.pdf")
            File.WriteAllBytes(path, MakePdf(pages, ownerPassword:=If(pages = 3, "owner", Nothing)))
            files.Add(New LetterRecipients With {.RecipientID = Guid.NewGuid(), .LetterRecipientID = pages},
                      New PFResult(Of FileDefinition) With {.IsSuccess = pages <> 4, .Value = New FileDefinition(New Uri(path), IO.Path.GetFileName(path), path)})
        Next
        Dim output = Path.Combine(folder, "merged.pdf")

        Dim result = New PdfMergeHelper().MergePdfFilesAndSetPageCount(files, output)

        Assert.True(result.IsSuccess, result.Message)
        Assert.Equal(5, PageCount(File.ReadAllBytes(output)))
        Assert.Equal({2, 3, 0}, files.Values.OrderBy(Function(f) f.Value.FileName).Select(Function(f) f.Value.PageCount))
    End Sub

    ' A landscape A4 page is turned and scaled onto a portrait Letter page in place in blob
    ' storage; a Letter page needs no tweak and its blob is not rewritten.
    <Fact>
    Public Async Function RescalingFitsPagesToLetter() As Task
        Dim landscape = $"rescale/{Guid.NewGuid()}.pdf"
        Dim letter = $"rescale/{Guid.NewGuid()}.pdf"
        Await SaveBlob("working", landscape, MakePdf(2, 842, 595))
        Dim letterPdf = MakePdf(1)
        Await SaveBlob("working", letter, letterPdf)
        Dim rescaler As New PdfDocumentRescalingHelper(Blobs(), 8.5F, 11.0F, True)

        Await rescaler.Scale(New DownloadBlobRequest("working", landscape))
        Await rescaler.Scale(New DownloadBlobRequest("working", letter))

        Using pdf = UglyToad.PdfPig.PdfDocument.Open(Await ReadBlob("working", landscape))
            Assert.Equal(2, pdf.NumberOfPages)
            Assert.All(pdf.GetPages(), Sub(p) Assert.Equal((612.0, 792.0), (Math.Round(p.Width), Math.Round(p.Height))))
        End Using
        Assert.Equal(letterPdf, Await ReadBlob("working", letter))
    End Function

    ' The letter kept for a mailed job comes back with the job's tracking number stamped on every
    ' page; with no letter kept, Click2Mail's proof of the job is used, its cover page dropped and
    ' its watermark hidden on every page after it.
    <Fact>
    Public Async Function MailedLetterCarriesItsTrackingNumber() As Task
        Dim sentOn As New DateTime(2026, 8, 9)
        Dim kept As New SendMail.SendMailItem With {.ID = Guid.NewGuid(), .CreatedOn = sentOn}
        Await SaveBlob("mailings", SendMailAzureOutputHelper.AzureFileDefinition("mailings", kept.ID, sentOn, 5151).Blob, MakePdf(2))
        Dim proofJob = SubmitC2MJob(MakePdf(3), "Dana", "Proof", "12 Oak St", "Springfield", "IL", "62704")
        Dim sendMailInfo As New Dictionary(Of Integer, SendMail.SendMailItem) From {{5151, kept}}
        Dim request As New MailStatusMergeLetterRequest With {.EmbedTrackingNumber = True, .HorizontalAlignment = HorizontalAlignmentType.Left, .VerticalAlignment = VerticalAlignmentType.Bottom}
        Dim helper As New AppendLetterHelper(Guid.NewGuid(), C2MUrl, C2MAuth, TrackingType.Tracing)

        Using letter As New MemoryStream, proof As New MemoryStream
            Dim letterResult = Await helper.ProcessOriginalLetterOrSanitizeJobProof(Blobs(), letter, New JobStatusRequest With {.ID = 5151, .BarCode = "00300902123000000123"}, request, sendMailInfo)
            Dim proofResult = Await helper.ProcessOriginalLetterOrSanitizeJobProof(Blobs(), proof, New JobStatusRequest With {.ID = proofJob, .BarCode = "00300902123000000456"}, request, sendMailInfo)

            Assert.True(letterResult.IsSuccess, letterResult.Message)
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(letter.ToArray())
                Assert.All(pdf.GetPages(), Sub(p) Assert.Contains("IMB#: 00300902123000000123", String.Join(" ", p.GetWords().Select(Function(w) w.Text))))
                Assert.Equal(2, pdf.NumberOfPages)
            End Using
            Assert.True(proofResult.IsSuccess, proofResult.Message)
            Assert.Equal(3, PageCount(proof.ToArray()))
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(proof.ToArray())
                ' The mail house's 8 x 8 watermark is left on no page, only the 1 x 1 image put in its place.
                Assert.All(pdf.GetPages(), Sub(p) Assert.All(p.GetImages(), Sub(i) Assert.Equal(1, i.WidthInSamples)))
            End Using
            Assert.Contains("IMB#: 00300902123000000456", PdfText(proof.ToArray()))
        End Using
    End Function

End Class
