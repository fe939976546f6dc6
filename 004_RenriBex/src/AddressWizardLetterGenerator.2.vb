' Splits one PDF attachment held in blob storage into one PDF per letter recipient and returns a
' result for each recipient. Run sets each recipient's start page and then takes one of two split
' paths. One splits the file evenly by page count. The other copies and rescales the file, then
' cuts it at each recipient's start page. Both paths copy the source into working storage under
' the transaction id and split it in memory with a custom iText splitter. That splitter takes each
' output's blob path from a queue filled in recipient order. Run then has a merge helper set page
' counts and optionally merge the letters, and it fails any recipient left with zero pages.
Imports System.IO
Imports System.Threading
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.AddressWizard
Imports Alvinex.Core.Models.MailFuze
Imports Alvinex.Core.Models.Utilities
Imports Alvinex.Core.Services.Common
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json

Public Class AddressWizardLetterGenerator
    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _transactionId As Guid
    ''' <summary>
    ''' The attachment that both split paths load as their source.
    ''' </summary>
    Private ReadOnly _fixedLetterAttachmentID As Guid = Guid.Empty
    ''' <summary>
    ''' Only FixedPageNum selects the even split; any other value splits by recipient start pages.
    ''' </summary>
    Private ReadOnly _pageOption As AddressWizardPageOption = 0
    ''' <summary>
    ''' Read only by the start-page path, which rescales the copied file to these target dimensions.
    ''' </summary>
    Private ReadOnly _documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    Private ReadOnly _logger As ILogger

    ''' <summary>
    ''' The recipients sequence is enumerated several times per run, so it must give the same order
    ''' each time for queued blob paths to match split output.
    ''' </summary>
    Public Sub New(blobService As IBlobService, transactionId As Guid, fixedLetterAttachmentID As Guid, pageOption As AddressWizardPageOption, documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints, targetContainer As String, Recipients As IEnumerable(Of LetterRecipients), Optional logger As ILogger = Nothing)
        _blobService = blobService
        _transactionId = transactionId
        _fixedLetterAttachmentID = fixedLetterAttachmentID
        _pageOption = pageOption
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        Me.Recipients = Recipients
        _logger = If(logger, NullLogger.Instance)
    End Sub

    Private Property Recipients As IEnumerable(Of LetterRecipients)

    ''' <summary>
    ''' Every existing key gets one shared RentManagerResult instance with the given status and
    ''' message, so a later change to one entry shows in all of them; IsSuccess is not set here.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of LetterRecipients, RentManagerResult), rmStatus As RentManagerResult.RentManagerStatus, message As String)
        Dim x = results.Keys
        Dim tmpResult = New RentManagerResult With {
            .Status = rmStatus,
            .Message = message
        }
        ' An empty dictionary is left unchanged.
        If x.Count > 0 Then
            For i As Integer = 0 To x.Count - 1
                If results.ContainsKey(x(i)) Then
                    results(x(i)) = tmpResult
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' iText's PdfSplitter asks for a writer once per output document, in order. This subclass
    ''' answers each request by dequeuing the next blob target, so the queue needs one entry per
    ''' expected piece. An empty queue makes Dequeue throw, and the callers' Try blocks catch that.
    ''' </summary>
    Private Class AzureCustomSplitter
        Inherits PdfSplitter

        Private ReadOnly _blobService As IBlobService
        Private ReadOnly _docPaths As Queue(Of SaveBlobStreamRequest)

        Public Sub New(ByRef blobService As IBlobService, pdfDocument As PdfDocument, ByRef docPaths As Queue(Of SaveBlobStreamRequest))
            MyBase.New(pdfDocument)
            pdfDocument.SetCloseWriter(False)
            _blobService = blobService
            _docPaths = docPaths
        End Sub

        ''' <summary>
        ''' The page range argument is ignored, so only the order of calls decides which blob each
        ''' piece is written to. Each writer buffers into a new MemoryStream until PersistAndClose
        ''' is called.
        ''' </summary>
        Protected Overrides Function GetNextPdfWriter(documentPageRange As PageRange) As PdfWriter
            Dim definition As SaveBlobStreamRequest = _docPaths.Dequeue
            Return New AzurePdfWriter(New MemoryStream, _blobService, definition)
        End Function

    End Class

    ''' <summary>
    ''' Returns a result for each recipient. Split failures come from the split step, and zero-page
    ''' failures are added after the page count step.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of LetterRecipients, RentManagerResult))

        Dim results As SortedDictionary(Of LetterRecipients, RentManagerResult)

        ' Each recipient's ID becomes its start page. For example, IDs 1, 4 and 9 on a 12-page
        ' file give ranges 1-3, 4-8 and 9-12 in the start-page path.
        For Each recipient In Recipients
            recipient.PageNum = recipient.LetterRecipientID
        Next

        If _pageOption = AddressWizardPageOption.FixedPageNum Then

            Dim internalResults = Await RunSplitMergeFileLetterPrep
            results = internalResults

        Else

            Dim internalResults = Await RunSplitMergeFileByPageMarkerPrep
            results = internalResults

        End If

        Dim pageCountResults As PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult))

        ' Merging also sets page counts; without merging, only the counts are set.
        If mergeLetters Then

            pageCountResults = Await SetPageCountAndMergeDownloadedFiles(results)

        Else

            pageCountResults = Await SetPageCount(results)

        End If

        Dim noPagesMsg = "The uploaded PDF attachment has zero pages."

        ' When the page count step fails, its message replaces the default zero-page text, and no
        ' counts are merged into results.
        If Not pageCountResults.IsSuccess Then
            noPagesMsg = pageCountResults.Message
        Else
            results.MergeWith(pageCountResults.Value, False)
        End If

        ' Catches recipients whose split succeeded but whose file has no pages. After a failed
        ' count step, any recipient whose count is still zero is marked failed with that step's
        ' message.
        For Each result In results
            If result.Value.IsSuccess Then
                If result.Value.Value.PageCount = 0 Then
                    result.Value.IsSuccess = False
                    result.Value.Message = noPagesMsg
                    result.Value.Status = RentManagerResult.RentManagerStatus.CollateFile
                End If
            End If
        Next

        Return results

    End Function

    ''' <summary>
    ''' Even split. Each recipient gets an equal, consecutive block of pages in the order of
    ''' Recipients. If the page total does not divide evenly, no file is written and every recipient
    ''' gets the same error.
    ''' </summary>
    Public Async Function RunSplitMergeFileLetterPrep() As Task(Of IDictionary(Of LetterRecipients, RentManagerResult))

        Dim rmStatus = RentManagerResult.RentManagerStatus.GenerateFile
        ' Every recipient starts with a Nothing result. A duplicate recipient makes ToDictionary
        ' throw, and the sorted order follows the LetterRecipients comparer rather than the order
        ' of Recipients.
        Dim results As New SortedDictionary(Of LetterRecipients, RentManagerResult)(Recipients.ToDictionary(Function(x) x, Function(y) CType(Nothing, RentManagerResult)))

        'Copy Source file to working

        Dim sourceAttachmentHelper As New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.ACP, "NA", _fixedLetterAttachmentID, CancellationToken.None)
        Dim thisAttachmentMeta As AttachmentMeta = Await sourceAttachmentHelper.GetAttachmentMeta
        Dim thisBlob As AzureFileDefinition = sourceAttachmentHelper.GetAttachmentFilePath(thisAttachmentMeta)

        Dim exists As Boolean = Await _blobService.ExistsAsync(New GetBlobRequest(thisBlob.Container, thisBlob.Blob))

        ' The file is copied into working storage only when the source blob exists. Otherwise
        ' thisBlob still points at the source, and the download below reports it as missing.
        If thisBlob IsNot Nothing AndAlso exists Then

            Dim workingAttachmentHelper = Await sourceAttachmentHelper.CopyTo(AttachmentHelperFileSource.Working, _transactionId)

            thisAttachmentMeta = Await workingAttachmentHelper.GetAttachmentMeta
            thisBlob = workingAttachmentHelper.GetAttachmentFilePath(thisAttachmentMeta)

        End If

        'Execute the split

        If thisBlob IsNot Nothing Then

            Try

                Using memStream As New MemoryStream

                    ' The whole file is buffered in memory and rewound so PdfReader reads it from
                    ' the start.
                    Using response As DownloadBlobResponse = Await _blobService.DownloadAsync(New DownloadBlobRequest(thisBlob))

                        If response.Exists Then

                            response.Content.CopyTo(memStream)
                            memStream.Position = 0

                            Using reader = New PdfReader(memStream)

                                Dim sourceDoc As New PdfDocument(reader)
                                Dim totalDocPageCount As Integer = CInt(sourceDoc.GetNumberOfPages.ToString)
                                ' For example, 12 pages and 3 recipients give 4 pages each.
                                Dim splitCount As Double = Math.Floor(totalDocPageCount / Recipients.Count)

                                ' 10 pages and 3 recipients leave a remainder of 1, so no split
                                ' happens.
                                If totalDocPageCount Mod Recipients.Count = 0 Then

                                    'lets spoof the document page ranges, something that is unsupported by itext
                                    Dim docPaths As New Queue(Of SaveBlobStreamRequest)
                                    ' Queue order matches Recipients order, so the i-th block of
                                    ' splitCount pages goes to the i-th recipient.
                                    For Each rec In Recipients
                                        docPaths.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working", Path.Combine(_transactionId.ToString, $"{rec.RecipientID}--{thisAttachmentMeta.FileName}"), Nothing, "application/pdf")))
                                    Next

                                    Dim azureSplitter As New AzureCustomSplitter(_blobService, sourceDoc, docPaths)
                                    Dim docs As IList(Of PdfDocument) = azureSplitter.SplitByPageCount(CInt(splitCount))

                                    For Each doc In docs

                                        ' The writer is the AzurePdfWriter made by
                                        ' GetNextPdfWriter. It is captured before Close so it can
                                        ' still be persisted afterwards.
                                        Dim amnts As AzurePdfWriter = DirectCast(doc.GetWriter, AzurePdfWriter)

                                        ' Close finishes writing the PDF into the writer's stream,
                                        ' and PersistAndClose then uploads that stream to the
                                        ' queued blob path.
                                        doc.Close()
                                        Await amnts.PersistAndClose

                                    Next

                                    ' Paths are rebuilt with the same formula used for the queue,
                                    ' so each result names the blob written for that recipient.
                                    For Each recipient In Recipients
                                        results(recipient) = New RentManagerResult With {
                                                .IsSuccess = True,
                                                .Status = rmStatus,
                                                .Value = New AzureFileDefinition("working", Path.Combine(_transactionId.ToString, $"{recipient.RecipientID}--{thisAttachmentMeta.FileName}"), Nothing, "application/pdf")
                                            }
                                    Next

                                Else
                                    AssignErrorToEachRecipient(results, rmStatus, "Page count mismatch; The number of pages / recipient in the merge file don't balance.")
                                End If

                            End Using

                        Else
                            AssignErrorToEachRecipient(results, rmStatus, $"Address Wizard file not found for splitting; {thisBlob}")
                        End If

                    End Using

                End Using

            Catch ex As Exception
                ' Any failure in downloading, parsing, splitting or uploading marks every
                ' recipient as failed with the exception text. Pieces already uploaded stay in
                ' storage.
                AssignErrorToEachRecipient(results, rmStatus, ex.Message)
            End Try

        Else
            AssignErrorToEachRecipient(results, rmStatus, "Unable to copy merge file attachment to letter.")
        End If

        Return results

    End Function

    ''' <summary>
    ''' Start-page split. Each recipient's piece runs from its own PageNum to one page before the
    ''' next recipient's, and the last recipient's piece runs to the end of the file. The split
    ''' works on a rescaled "_alt" copy of the working file.
    ''' </summary>
    Public Async Function RunSplitMergeFileByPageMarkerPrep() As Task(Of IDictionary(Of LetterRecipients, RentManagerResult))

        Dim rmStatus = RentManagerResult.RentManagerStatus.GenerateFile

        ' As in the even split, every recipient starts with a Nothing result.
        Dim results As New SortedDictionary(Of LetterRecipients, RentManagerResult)(Recipients.ToDictionary(Function(x) x, Function(y) CType(Nothing, RentManagerResult)))

        'Copy Source file to working

        Dim sourceAttachmentHelper As New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.ACP, "NA", _fixedLetterAttachmentID, CancellationToken.None)

        Dim thisAttachmentMeta As AttachmentMeta = Await sourceAttachmentHelper.GetAttachmentMeta
        Dim thisBlob As AzureFileDefinition = sourceAttachmentHelper.GetAttachmentFilePath(thisAttachmentMeta)

        Dim workingBlob As AzureFileDefinition = Nothing

        Dim exists As Boolean = Await _blobService.ExistsAsync(New GetBlobRequest(thisBlob.Container, thisBlob.Blob))

        ' The copy and rescale steps are outside the Try below, so their exceptions reach the
        ' caller instead of becoming per-recipient errors.
        If thisBlob IsNot Nothing AndAlso exists Then

            Dim workingAttachmentHelper = Await sourceAttachmentHelper.CopyTo(AttachmentHelperFileSource.Working, _transactionId)

            thisAttachmentMeta = Await workingAttachmentHelper.GetAttachmentMeta
            thisBlob = workingAttachmentHelper.GetAttachmentFilePath(thisAttachmentMeta)

            rmStatus = RentManagerResult.RentManagerStatus.TweakFile

            'Create internal copy of file.  We'll use this as our origin for the Page Marker redactions
            '  and for the letter source

            workingBlob = thisBlob.CloneDefinitionWithPostfix("_alt")
            ' The split reads this "_alt" copy, not the working file itself.
            Await _blobService.CopyAsync(New CopyBlobRequest(thisBlob, workingBlob))

            ' The rescaler gets the target width and height and whether resizing is allowed, and
            ' it is then pointed at the "_alt" blob that the split downloads next.
            Dim rescaler As New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth,
                                                                      _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight,
                                                                      _documentDimensionsConstraints.ResizePermitted)

            'rescale file.
            Await rescaler.Scale(New DownloadBlobRequest(workingBlob))

            ' Errors reported later in this method carry GenerateFile.
            rmStatus = RentManagerResult.RentManagerStatus.GenerateFile


        End If

        'Execute the split

        If workingBlob IsNot Nothing Then

            Try

                Using memStream As New MemoryStream

                    Using response As DownloadBlobResponse = Await _blobService.DownloadAsync(New DownloadBlobRequest(workingBlob))

                        If response.Exists Then

                            response.Content.CopyTo(memStream)
                            memStream.Position = 0

                            Using reader = New PdfReader(memStream)

                                Dim sourceDoc As New PdfDocument(reader)

                                ' Used as the end page of the last recipient's range.
                                Dim totalDocPageCount As Integer = CInt(sourceDoc.GetNumberOfPages.ToString)
                                Dim pageRanges As New List(Of PageRange)
                                Dim docPaths As New Queue(Of SaveBlobStreamRequest)

                                Dim pageNum As Integer = 1
                                Dim previousPageNum As Integer = 1

                                'lets spoof the document page ranges, something that is unsupported by itext
                                Recipients.ForEachNext(
                                    Sub(currentRecipient As LetterRecipients, nextRecipient As LetterRecipients)
                                        ' Queue entries and page ranges are added in the same
                                        ' step, so the n-th range pairs with the n-th blob path.
                                        docPaths.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working", Path.Combine(_transactionId.ToString, $"{currentRecipient.RecipientID}--{thisAttachmentMeta.FileName}"), Nothing, "application/pdf")))
                                        pageNum = currentRecipient.PageNum
                                        ' For example, start pages 1, 3 and 6 on a 7-page file
                                        ' give "1-2", "3-5" and "6-7".
                                        previousPageNum = If(nextRecipient IsNot Nothing, nextRecipient.PageNum - 1, totalDocPageCount)
                                        pageRanges.Add(New PageRange($"{pageNum}-{previousPageNum}"))
                                    End Sub
                                )

                                Dim azureSplitter As New AzureCustomSplitter(_blobService, sourceDoc, docPaths)
                                ' ExtractPageRanges makes one document per range in list order,
                                ' and each one takes the next queued writer.
                                Dim docs As IList(Of PdfDocument) = azureSplitter.ExtractPageRanges(pageRanges)

                                For Each doc In docs

                                    Dim amnts As AzurePdfWriter = DirectCast(doc.GetWriter, AzurePdfWriter)

                                    doc.Close()
                                    Await amnts.PersistAndClose

                                Next

                                ' Every recipient is marked successful once all pieces are
                                ' uploaded. Whether a piece has any pages is checked later in Run
                                ' by the page count.
                                For Each recipient In Recipients
                                    results(recipient) = New RentManagerResult With {
                                    .IsSuccess = True,
                                    .Status = rmStatus,
                                    .Value = New AzureFileDefinition("working", Path.Combine(_transactionId.ToString, $"{recipient.RecipientID}--{thisAttachmentMeta.FileName}"), Nothing, "application/pdf")
                                }
                                Next

                            End Using

                        Else
                            AssignErrorToEachRecipient(results, rmStatus, $"Address Wizard source file not found; {workingBlob}")
                        End If

                    End Using

                End Using

            Catch ex As Exception
                AssignErrorToEachRecipient(results, rmStatus, ex.Message)
            End Try

        Else
            ' workingBlob is set only when the source existed and was copied, so a missing source
            ' ends up here.
            AssignErrorToEachRecipient(results, rmStatus, "Unable to split source file attachment into letters.")
        End If

        Return results

    End Function

    ''' <summary>
    ''' Uses the "working" container that holds the split letters and passes the transaction id,
    ''' which is the folder the pieces were written under.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))

        Dim helper As New AzurePdfMergeHelper(_blobService, "working")
        Return Await helper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString)

    End Function

    ''' <summary>
    ''' Reads page counts for the split letters in the "working" container without merging them.
    ''' </summary>
    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of LetterRecipients, RentManagerResult)) As Task(Of PFResult(Of SortedDictionary(Of LetterRecipients, RentManagerResult)))

        Dim helper As New AzurePdfMergeHelper(_blobService, "working")
        Return Await helper.SetPageCount(runLetterTemplatesResult)

    End Function


End Class
