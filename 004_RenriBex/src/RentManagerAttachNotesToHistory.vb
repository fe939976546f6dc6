' Posts history notes and their stored files to a Rent Manager REST endpoint in size-limited
' batches and returns results pairing each request with its created record and status. It first
' adds up the blob sizes of the first note's files and uses that total as the expected size of
' every note. Above the cut-off, all notes are sent in groups of 20 with their files removed and a
' suffix added to the note. Otherwise notes are grouped so their combined file count stays under a
' limit derived from that size, and each group's files are downloaded and posted along with the
' JSON. Created records are matched back to their requests by MetaTag.
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Extensions

Imports Newtonsoft.Json

Public Class RentManagerAttachNotesToHistory
    Private ReadOnly _blobService As IBlobService
    Private _rentManagerRestURL As String
    Private _apiToken As String
    Private _query As String
    ''' <summary>
    ''' In the oversized path the note objects in this list are modified in place: their files are
    ''' cleared and their notes get a suffix.
    ''' </summary>
    Private _historyNoteAttachments As IList(Of HistoryAttachment)

    Public Sub New(blobService As IBlobService, rentManagerRestURL As String, apiToken As String, query As String,
                   historyNoteAttachments As IList(Of HistoryAttachment))
        _blobService = blobService
        _rentManagerRestURL = rentManagerRestURL
        _apiToken = apiToken
        _query = query
        _historyNoteAttachments = historyNoteAttachments
    End Sub

    ''' <summary>
    ''' Add the list of files to RentManager History Note
    ''' </summary>
    Public Async Function AddNotesToHistory() As Task(Of IList(Of HistoryAttachmentResult))
        ' Null properties are left out of the JSON, so notes whose HistoryAttachments were set to
        ' Nothing are sent without that field.
        Dim jsonSerializerSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }
        Dim rmAPIHelper As New RentManagerAPIHelper
        ' One status object serves every result of a post; the normal path replaces it after each
        ' batch, while the oversized path keeps this single instance for all batches.
        Dim dataResponse As New PFDataResponse
        Dim allResponse As New List(Of HistoryAttachmentResult)

        ' This stays 0 when the list is empty or the first note has no files, and the batch limit
        ' below then becomes 10.
        Dim contentLength As Long
        Dim firstHistoryAttachment =
                Me._historyNoteAttachments.FirstOrDefault
        If firstHistoryAttachment IsNot Nothing Then
            For Each historyAttachmentDetail In firstHistoryAttachment.HistoryAttachments
                contentLength += Await Me._blobService.GetContentLengthAsync(
                    New GetBlobRequest(historyAttachmentDetail.File.AzureFile), CancellationToken.None)
            Next
        End If

        ' 27.6 * 1024 * 1024 = 28,940,697.6 bytes, which is compared against the first note's
        ' combined file size.
        Dim doesNotExceedRestClientCutOff = 27.6D * 1024 * 1024
        If contentLength > doesNotExceedRestClientCutOff Then
            ' Assume that even single history attachment has too much content
            ' Send only the notes to history, without their files
            Dim tooLargeResponse As New PFDataResponse() With {
                .HttpStatus = System.Net.HttpStatusCode.RequestEntityTooLarge,
                .ReturnCode = -2,
                .ErrorMessage = "Attachment omitted; PDF is larger than 30MB."
            }
            ' Up to 20 notes go into each post, and each post carries only the JSON "data" field
            ' with no file parts.
            For Each attachmentBatch In Me._historyNoteAttachments.Batch(20)
                Dim pdtformContent As New Dictionary(Of String, Object)
                For Each attachment In attachmentBatch
                    attachment.HistoryAttachments = Nothing
                    Dim passHistoryAttachment As HistoryAttachment = attachment
                    attachment.Note = passHistoryAttachment.Note & " (Attachment too large to include)"
                Next
                pdtformContent.Add("data",
                                   JsonConvert.SerializeObject(attachmentBatch, Formatting.None,
                                                               jsonSerializerSettings))
                Dim rmResponse As RMAPIResponse = rmAPIHelper.PostRentManagerFiles(Me._rentManagerRestURL,
                                                                                   Me._apiToken, Me._query,
                                                                                   pdtformContent)
                ' A ReturnCode of 0 after this call is treated as success.
                dataResponse.ProcessRMAPIError(rmResponse, False)

                Dim historyAttachmentResults As IEnumerable(Of HistoryAttachmentResult)
                If dataResponse.ReturnCode = 0 Then
                    Dim allCreatedHistoryAttachments =
                            JsonConvert.DeserializeObject(Of IList(Of HistoryAttachment))(rmResponse.ReturnData)
                    ' On success the status is still set to RequestEntityTooLarge, so the results
                    ' show that the files were left out.
                    dataResponse.HttpStatus = System.Net.HttpStatusCode.RequestEntityTooLarge

                    ' GroupJoin collects the created records whose MetaTag equals the request's
                    ' MetaTag, and First takes the first of them, so each request expects at least
                    ' one match.
                    historyAttachmentResults = attachmentBatch.GroupJoin(allCreatedHistoryAttachments.AsEnumerable(),
                                                                 Function(request) request.MetaTag,
                                                                 Function(response) response.MetaTag,
                                                                 Function(request, response) New HistoryAttachmentResult With
                                                                             {
                                                                                 .PFDataResponse = dataResponse,
                                                                                 .Request = request,
                                                                                 .Response = response.First
                                                                             })
                Else
                    ' On failure there is no created record, so each result holds only the request
                    ' and the error status.
                    historyAttachmentResults = attachmentBatch.Select(
                            Function(attachment) New HistoryAttachmentResult With
                                                     {
                                                         .PFDataResponse = dataResponse,
                                                         .Request = attachment})
                End If

                ' Every note gets two results: one with the post outcome and one with the fixed
                ' too-large status.
                For Each historyAttachmentResult In historyAttachmentResults
                    allResponse.Add(historyAttachmentResult)
                    ' Add in the original attachment as well.
                    allResponse.Add(New HistoryAttachmentResult With {
                        .PFDataResponse = tooLargeResponse,
                        .Request = historyAttachmentResult.Request
                    })
                Next
            Next

            Return allResponse
        End If

        Dim batchNumber As Integer = 0
        Dim eventuallyGoesNullHistoryAttachments As IEnumerable(Of HistoryAttachment) = Nothing
        'STEP 2: Build batches of attachments that stay under the size cut-off
        Dim maximumAttachments As Integer =
                Math.Min(10, Math.Floor(doesNotExceedRestClientCutOff / Math.Max(1, contentLength)))
        eventuallyGoesNullHistoryAttachments =
            Me._historyNoteAttachments.Skip(batchNumber).TakeWhileAggregate(Of Integer)(
                0,
                Function(attachmentDetailCount As Integer, attachment As HistoryAttachment) As Integer
                    ' The running value counts file details, and the predicate admits notes while
                    ' that count stays at or below the limit. With a limit of 5, notes with 2, 2
                    ' and 3 files give 2, 4 and then 7, so the batch holds the first two. A note
                    ' with more files than the limit returns exactly the limit when it comes
                    ' first, so it is sent alone, and limit + 1 otherwise, so it starts the next
                    ' batch.
                    If attachment.HistoryAttachments.Count > maximumAttachments Then
                        Return If(attachmentDetailCount = 0, maximumAttachments, maximumAttachments + 1)
                    End If
                    Return attachmentDetailCount + attachment.HistoryAttachments.Count
                End Function,
                Function(attachmentDetailCount As Integer) attachmentDetailCount <= maximumAttachments)

        ' The loop ends when the next selection from the remaining notes is empty.
        Do While eventuallyGoesNullHistoryAttachments IsNot Nothing AndAlso eventuallyGoesNullHistoryAttachments.Any()
            'STEP 3: Download the files that will go to history 
            Dim main As New Dictionary(Of String, Object)
            ' Flattens each note into one row per file while keeping a link to its note, so every
            ' file is downloaded once.
            Dim historyAttachmentJoinHistoryAttachmentDetails =
                            (From a As HistoryAttachment In eventuallyGoesNullHistoryAttachments
                            From had As HistoryAttachmentDetail In a.HistoryAttachments Select New With {
                                .Attachment = a,
                                .AttachmentDetails = had
                            })
            For Each historyAttachmentJoinHistoryAttachmentDetail In historyAttachmentJoinHistoryAttachmentDetails
                Using downloadBlobResponse =
                            Await Me._blobService.DownloadAsync(
                                New DownloadBlobRequest(historyAttachmentJoinHistoryAttachmentDetail.
                                                        AttachmentDetails.File.AzureFile) _
                                With {.FetchContentLength = True})
                    ' Each file becomes a form part keyed by its MetaTag. These keys must be
                    ' unique within a batch and differ from "data", because Dictionary.Add throws
                    ' on a repeated key.
                    main.Add(historyAttachmentJoinHistoryAttachmentDetail.AttachmentDetails.File.MetaTag,
                             New RentManagerAPIHelper.FileParameter With {
                                 .File = downloadBlobResponse.Content.ReadAllBytes,
                                 .FileName = Path.GetFileName(downloadBlobResponse.Name)
                             })
                End Using
            Next

            ' The JSON part carries the notes themselves, whose file MetaTags name the form parts
            ' added above.
            main.Add("data",
                            JsonConvert.SerializeObject(eventuallyGoesNullHistoryAttachments, Formatting.None,
                                                  jsonSerializerSettings))
            'STEP 4: Attach the files to RM History Notes (including metatag)
            Dim rmResponse As RMAPIResponse = rmAPIHelper.PostRentManagerFiles(Me._rentManagerRestURL, Me._apiToken, Me._query, main)
            dataResponse.ProcessRMAPIError(rmResponse, False)
            If dataResponse.ReturnCode = 0 Then
                Dim allCreatedHistoryAttachments = JsonConvert.DeserializeObject(Of IList(Of HistoryAttachment))(rmResponse.ReturnData)
                ' As in the oversized path, created records are matched to requests by MetaTag,
                ' and each request needs at least one match for First.
                allResponse.AddRange(eventuallyGoesNullHistoryAttachments.GroupJoin(allCreatedHistoryAttachments.AsEnumerable(),
                                                                       Function(request) request.MetaTag,
                                                                       Function(response) response.MetaTag,
                                                                       Function(request, response) New HistoryAttachmentResult With
                                                                                   {
                                                                                       .PFDataResponse = dataResponse,
                                                                                       .Request = request,
                                                                                       .Response = response.First
                                                                                   }))
            Else
                allResponse.AddRange(eventuallyGoesNullHistoryAttachments.Select(
                        Function(attachment) New HistoryAttachmentResult With
                                                 {
                                                     .PFDataResponse = dataResponse,
                                                     .Request = attachment}))
            End If

            ' Selection always restarts from the full list, so this offset counts how many notes
            ' have already been posted.
            batchNumber += eventuallyGoesNullHistoryAttachments.Count
            ' A fresh status object keeps the results already returned from being changed by the
            ' next post.
            dataResponse = New PFDataResponse()
            ' This uses the same grouping rule as the first selection, applied to the notes that
            ' have not been posted yet.
            eventuallyGoesNullHistoryAttachments =
                            Me._historyNoteAttachments.Skip(batchNumber).TakeWhileAggregate(Of Integer)(
                                0,
                                Function(attachmentDetailCount As Integer, attachment As HistoryAttachment) _
                                    As Integer
                                    If attachment.HistoryAttachments.Count > maximumAttachments Then
                                        Return If(attachmentDetailCount = 0, maximumAttachments, maximumAttachments + 1)
                                    End If

                                    Return attachmentDetailCount + attachment.HistoryAttachments.Count
                                End Function,
                                Function(attachmentDetailCount As Integer) _
                                    attachmentDetailCount <= maximumAttachments)
        Loop

        ' Results hold one entry per posted note, in batch order.
        Return allResponse
    End Function
End Class
