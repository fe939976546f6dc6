' Cuts one fixed PDF attachment into one letter file per address-wizard recipient and reports a
' result for each recipient. Run first calls RunSplitMergeFileByPageMarkerPrep, which copies the
' attachment into the transaction's working folder, rescales an "_alt" copy and splits that copy
' by each recipient's page range. The split goes through AzureCustomSplitter, which takes one save
' request per range from a queue filled alongside the ranges. Run then passes the results to
' AzurePdfMergeHelper to set page counts and, when asked, merge the files, and marks any letter
' left with zero pages as failed.
Imports System.IO
Imports System.Threading
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.AddressWizard
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.Utilities
Imports Alvinex.Core.Services.Common
Imports Alvinex.Core.Types
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Microsoft.Extensions.Logging

Public Class AddressWizardLetterGenerator(Of TLetterRecipient As LetterRecipientBase)

    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _transactionId As Guid
    Private ReadOnly _fixedLetterAttachmentID As Guid = Guid.Empty
    Private ReadOnly _pageOption As AddressWizardPageOption = 0
    Private ReadOnly _documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints
    Private ReadOnly _targetContainer As String
    Private ReadOnly _logger As ILogger

    Public Sub New(blobService As IBlobService,
                   transactionId As Guid,
                   fixedLetterAttachmentID As Guid,
                   pageOption As AddressWizardPageOption,
                   documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints,
                   targetContainer As String,
                   Recipients As IEnumerable(Of TLetterRecipient),
                   Optional logger As ILogger = Nothing)

        _blobService = blobService
        _transactionId = transactionId
        _fixedLetterAttachmentID = fixedLetterAttachmentID
        _pageOption = pageOption
        _documentDimensionsConstraints = documentDimensionsConstraints
        _targetContainer = targetContainer
        Me.Recipients = Recipients
        _logger = If(logger, Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance)
    End Sub

    ''' <summary>
    ''' Only recipients that are AddressWizardLetterRecipients take part in splitting, so any other
    ''' recipient never appears in the results.
    ''' </summary>
    Private Property Recipients As IEnumerable(Of TLetterRecipient)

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
        ''' iText asks for one writer per page range, in range order, so each call dequeues the save
        ''' request that was queued for the same recipient. The queue must hold at least as many
        ''' requests as there are ranges, or Dequeue throws.
        ''' </summary>
        Protected Overrides Function GetNextPdfWriter(ByVal documentPageRange As PageRange) As PdfWriter
            Dim pd = _docPaths.Dequeue()

            Return New AzurePdfWriter(New IO.MemoryStream(), _blobService, pd)
        End Function

    End Class

    ''' <summary>
    ''' Every key receives the same MailFuzeResult instance, so a later change to one entry is seen
    ''' through all of them. An empty map is left unchanged. The callers pass rmSuccessStatus, which
    ''' is Processing at each call, so errors carry that status rather than Failed.
    ''' </summary>
    Private Sub AssignErrorToEachRecipient(ByRef results As SortedDictionary(Of AddressWizardLetterRecipients, MailFuzeResult), rmStatus As MailFuzeResult.ProcessStatus, message As String)
        Dim keysList = results.Keys
        Dim errState = New MailFuzeResult() With {
            .Status = rmStatus,
            .Message = message
        }
        If keysList.Count > 0 Then
            For i = 0 To keysList.Count - 1
                If results.ContainsKey(keysList(i)) Then
                    results(keysList(i)) = errState
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' When mergeLetters is True, page counts are set and the split files are merged. Otherwise
    ''' only page counts are set. Either way the returned map is the split result, updated in place.
    ''' </summary>
    Public Async Function Run(mergeLetters As Boolean) As Task(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))
        Dim runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult) = Await RunSplitMergeFileByPageMarkerPrep()
        Dim azurePdfResult As CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult))

        If mergeLetters Then
            azurePdfResult = Await SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult)
        Else
            azurePdfResult = Await SetPageCount(runLetterTemplatesResult)
        End If

        ' This default message is used only when the page-count step succeeded. If that step
        ' failed, its own message replaces it for every zero-page letter.
        Dim msg = "The uploaded PDF attachment has zero pages."
        If Not azurePdfResult.IsSuccess Then
            msg = azurePdfResult.Message
        Else
            runLetterTemplatesResult.MergeWith(azurePdfResult.Value, False)
        End If

        For Each letterResult In runLetterTemplatesResult
            ' A result already marked unsuccessful keeps its own message. Only a successful letter
            ' whose file has 0 pages is turned into a failure.
            If letterResult.Value.IsSuccess AndAlso letterResult.Value.Value.PageCount = 0 Then
                letterResult.Value.IsSuccess = False
                letterResult.Value.Message = msg
                letterResult.Value.Status = MailFuzeResult.ProcessStatus.Failed
            End If
        Next

        Return runLetterTemplatesResult
    End Function

    ''' <summary>
    ''' Runs in three steps: copy the attachment into the transaction's working folder, rescale an
    ''' "_alt" copy to the target dimensions, then split the copy into one working-folder file per
    ''' recipient.
    ''' </summary>
    Public Async Function RunSplitMergeFileByPageMarkerPrep() As Task(Of IDictionary(Of TLetterRecipient, MailFuzeResult))


        Dim rmSuccessStatus As MailFuzeResult.ProcessStatus = MailFuzeResult.ProcessStatus.Processing


        'create map for recipient/result
        Dim recipientsResultMap = New SortedDictionary(Of AddressWizardLetterRecipients, MailFuzeResult)(Me.Recipients.OfType(Of AddressWizardLetterRecipients).ToDictionary(Function(x) x, Function(y) CType(Nothing, MailFuzeResult)))

        Dim attachmentHelper = New AzureAttachmentHelper(_blobService, AttachmentHelperFileSource.MailFuzeTransaction, "NA", _fixedLetterAttachmentID, CancellationToken.None)
        Dim source_attachmentMeta = Await attachmentHelper.GetAttachmentMeta()
        Dim sourceDefinition = attachmentHelper.GetAttachmentFilePath(source_attachmentMeta)
        Dim workSourceDef As AzureFileDefinition = Nothing


        ' The working copy is made only when the attachment has a path and its blob exists.
        ' Otherwise workSourceDef stays Nothing and every recipient gets the split error.
        If sourceDefinition IsNot Nothing And Await _blobService.ExistsAsync(New GetBlobRequest(sourceDefinition.Container, sourceDefinition.Blob), CancellationToken.None) Then

            'add source to transaction folder that all other files with be saved to as we will work off these files after the page marker processing
            Dim trxHelper = Await attachmentHelper.CopyTo(AttachmentHelperFileSource.WorkingFolder, _transactionId)
            source_attachmentMeta = Await trxHelper.GetAttachmentMeta()
            sourceDefinition = trxHelper.GetAttachmentFilePath(source_attachmentMeta)

            rmSuccessStatus = MailFuzeResult.ProcessStatus.SplittingFilesByPageMarker

            'apply rescaling
            workSourceDef = sourceDefinition.CloneDefinitionWithPostfix("_alt")

            Await _blobService.CopyAsync(New CopyBlobRequest(sourceDefinition, workSourceDef), CancellationToken.None)

            Dim helper = New PdfDocumentRescalingHelper(_blobService, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentWidth, _documentDimensionsConstraints.TargetDocumentDimensions.DocumentHeight, _documentDimensionsConstraints.ResizePermitted)
            Await helper.Scale(New DownloadBlobRequest(workSourceDef), Nothing)

            ' The status goes back to Processing here, so results assigned later, both successes
            ' and errors, carry Processing.
            rmSuccessStatus = MailFuzeResult.ProcessStatus.Processing
        End If

        'split the retrieved pdf into individual files which will be saved out to the working folder
        If workSourceDef IsNot Nothing Then


            Try
                Using tmp2 = New MemoryStream()
                    Dim dlr = Await _blobService.DownloadAsync(New DownloadBlobRequest(workSourceDef))
                    Using dlr
                        If dlr.Exists Then
                            dlr.Content.CopyTo(tmp2)

                            ' CopyTo leaves the stream at its end, so it is rewound before iText
                            ' reads it.
                            tmp2.Position = 0
                            Using pdfReader As New PdfReader(tmp2)
                                Dim pdfSourceDocument = New PdfDocument(pdfReader)
                                Dim pageCount As Integer = CInt(pdfSourceDocument.GetNumberOfPages.ToString)

                                Dim pageRanges As New List(Of PageRange)
                                Dim fileDefinitions As New Queue(Of SaveBlobStreamRequest)()
                                Dim start = 1
                                Dim [end] = 1
                                ' The save requests and page ranges are filled in the same loop.
                                ' The n-th range is therefore written through the n-th dequeued
                                ' request, and both belong to the same recipient.
                                For Each invrcp In Me.Recipients.OfType(Of AddressWizardLetterRecipients)
                                    fileDefinitions.Enqueue(New SaveBlobStreamRequest(Nothing, New AzureFileDefinition("working", IO.Path.Combine(_transactionId.ToString, $"{invrcp.RecipientID}--{source_attachmentMeta.FileName}"), Nothing, "application/pdf")))
                                    start = invrcp.PageNumStart
                                    ' Integer.MaxValue means "to the last page". For example,
                                    ' PageNumStart 3 with PageNumEnd Integer.MaxValue on a 5-page
                                    ' file gives the range "3-5".
                                    [end] = If(invrcp.PageNumEnd = Integer.MaxValue, pageCount, invrcp.PageNumEnd)
                                    pageRanges.Add(New PageRange($"{start}-{[end]}"))
                                Next

                                Dim blobServiceClone = _blobService
                                Dim splitter = New AzureCustomSplitter(blobServiceClone, pdfSourceDocument, fileDefinitions)
                                Dim documents = splitter.ExtractPageRanges(pageRanges)
                                ' Each split document is closed first, so its PDF is complete in
                                ' its writer's stream before PersistAndClose is awaited.
                                For Each document In documents
                                    Dim PdfWriter = CType(document.GetWriter, AzurePdfWriter)
                                    document.Close()
                                    Await PdfWriter.PersistAndClose()
                                Next

                                'assign a download file name for each recipient
                                For Each invRecipient In Me.Recipients.OfType(Of AddressWizardLetterRecipients)
                                    recipientsResultMap(invRecipient) = New MailFuzeResult() With {.IsSuccess = True, .Status = rmSuccessStatus, .Value = New AzureFileDefinition("working", IO.Path.Combine(_transactionId.ToString, $"{invRecipient.RecipientID}--{source_attachmentMeta.FileName}"), Nothing, "application/pdf")}
                                Next
                            End Using
                        Else
                            AssignErrorToEachRecipient(recipientsResultMap, rmSuccessStatus, $"Address Wizard source file not found; {workSourceDef}")
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure while downloading, reading or splitting is recorded on every
                ' recipient and is not rethrown. Failures during the copy or rescaling steps above
                ' are not caught here.
                AssignErrorToEachRecipient(recipientsResultMap, rmSuccessStatus, ex.Message)
            End Try

        Else
            AssignErrorToEachRecipient(recipientsResultMap, rmSuccessStatus, "Unable to split source file attachment into letters.")
        End If

        ' The keys were built from Recipients, which are TLetterRecipient, so each one can be cast
        ' back through Object to the generic type.
        Return New SortedDictionary(Of TLetterRecipient, MailFuzeResult)(recipientsResultMap.ToDictionary(Function(kv) CType(CObj(kv.Key), TLetterRecipient), Function(kv) kv.Value))

    End Function

    ''' <summary>
    ''' The helper works on the "working" container under the transaction's folder, where the split
    ''' files were saved.
    ''' </summary>
    Private Async Function SetPageCountAndMergeDownloadedFiles(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))

        Dim mergeHelper = New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, "working")
        Dim azurePdfResult = Await mergeHelper.MergePdfFilesAndSetPageCount(runLetterTemplatesResult, _transactionId.ToString, Nothing, Nothing)

        Return azurePdfResult

    End Function

    ''' <summary>
    ''' Sets page counts only. No merge happens here.
    ''' </summary>
    Private Async Function SetPageCount(runLetterTemplatesResult As SortedDictionary(Of TLetterRecipient, MailFuzeResult)) As Task(Of CorePFResult(Of SortedDictionary(Of TLetterRecipient, MailFuzeResult)))

        Dim mergeHelper = New AzurePdfMergeHelper(Of TLetterRecipient)(_blobService, "working")
        Dim azurePdfResult = Await mergeHelper.SetPageCount(runLetterTemplatesResult)

        Return azurePdfResult

    End Function

End Class
