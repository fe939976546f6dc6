' Produces a PDF for a mail job. It first tries to use the originally mailed letter from blob
' storage, and otherwise fetches the remote job proof, strips its first page and watermark, and
' rewrites it. The public entry point chooses between the stored-letter path and the proof path.
' The proof path then runs three steps in order: fetch the proof URL, download into the caller's
' stream, and sanitize. Both paths can then stamp a tracking or tracing label on every page
' through EmbedTrackingNumber. Every step reports through a PFResult rather than throwing, and all
' steps read and write the same caller-owned output stream.
Imports Alvinex.Core.BlobStorage
Imports iText.IO.Font
Imports iText.IO.Image
Imports iText.Kernel.Colors
Imports iText.Kernel.Font
Imports iText.Kernel.Geom
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas
Imports iText.Kernel.Pdf.Canvas.Parser
Imports iText.Kernel.Pdf.Canvas.Parser.Data
Imports iText.Kernel.Pdf.Canvas.Parser.Listener
Imports iText.Kernel.Pdf.Extgstate
Imports iText.Kernel.Pdf.Xobject
Imports iText.Layout
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports Microsoft.Extensions.Logging
Imports System.IO

''' <summary>
''' Holds per-transaction settings (transaction ID, remote service URL and auth info, tracking type)
''' that every private step reads. The output stream itself is never stored in a field; it is passed
''' into each call.
''' </summary>
Public Class AppendLetterHelper
    Private ReadOnly xh As XMLHelper
    Private ReadOnly TransactionID As Guid
    Private ReadOnly C2MRestUrl As String
    Private ReadOnly C2MAuthInfo As String
    Private ReadOnly _1x1Base64 As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABAQMAAAAl21bKAAAAA1BMVEUAAACnej3aAAAAAXRSTlMAQObYZgAAAApJREFUCNdjYAAAAAIAAeIhvDMAAAAASUVORK5CYII="
    ''' <summary>
    ''' Decoded once per instance from the Base64 constant. ReplaceImage uses these bytes as the
    ''' image data that takes the place of the matched watermark XObject.
    ''' </summary>
    Private ReadOnly _1x1Bytes As Byte() = Convert.FromBase64String(_1x1Base64)
    Private ReadOnly TrackingType As TrackingType
    Private ReadOnly Logger As Microsoft.Extensions.Logging.ILogger
    Public Sub New(TransactionID As Guid, C2MRestUrl As String, C2MAuthInfo As String, TrackingType As TrackingType, Optional Logger As Microsoft.Extensions.Logging.ILogger = Nothing)
        Me.TransactionID = TransactionID
        Me.C2MRestUrl = C2MRestUrl
        Me.C2MAuthInfo = C2MAuthInfo
        Me.TrackingType = TrackingType
        Me.xh = New XMLHelper()
        ' When no logger is supplied, the abstractions NullLogger is used, so the LogError calls
        ' below never need a null check.
        Me.Logger = If(Logger, Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance)
    End Sub

    ''' <summary>
    ''' Asks the job service for the proof of JobID and parses the returned XML into a C2MJob.job to
    ''' read its statusUrl. Value is set only on success. Any exception is caught, including a
    ''' malformed URL thrown by the Uri constructor, and becomes Message plus a logged error.
    ''' </summary>
    Private Function GetJobProofDocumentUrl(RestUrl As String, AuthInfo As String, JobID As Integer) As PFResult(Of Uri)
        Dim result As New PFResult(Of Uri)
        Dim job As New C2MJob.job
        Try
            Dim jobProof As PFDataResponse = job.GetJobProof(RestUrl, AuthInfo, JobID)
            ' A status of 0 is the only value treated as success; any other status passes the
            ' service's error message straight through.
            If jobProof.Click2MailStatus = 0 Then
                Dim j As C2MJob.job = xh.Deserialize(Of C2MJob.job)(jobProof.ReturnDataAsXML)
                result.IsSuccess = True
                result.Value = New Uri(j.statusUrl)
            Else
                result.Message = jobProof.ErrorMessage
            End If
        Catch ex As Exception
            result.Message = $"Error getting job proof status URL for Job ID {JobID} caused by {ex.Message}."

            Logger.LogError(ex, "MailStatus Transaction Log: {0}; {1}", TransactionID, result.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the PDF from the current position of outputStream and rewrites the result into that
    ''' same stream. Callers must rewind outputStream to 0 first. A label built from TrackingType
    ''' plus JobStatus.BarCode is drawn at half opacity on every page, at the corner chosen by the
    ''' request's alignment.
    ''' </summary>
    Private Function EmbedTrackingNumber(outputStream As Stream, JobStatusMergeRequest As MailStatusMergeLetterRequest, JobStatus As JobStatusRequest) As PFResult
        Dim result As New PFResult
        Try
            Using ms As New MemoryStream()
                ' The source bytes are buffered in ms before the stream is truncated. PdfReader
                ' then reads from the copy while PdfWriter fills the emptied original, since one
                ' stream cannot be both source and target.
                outputStream.CopyTo(ms)
                outputStream.SetLength(0)

                ms.Position = 0
                Using writer As New PdfWriter(outputStream)
                    Using pdfDoc As New PdfDocument(New PdfReader(ms), writer)
                        ' Keeps outputStream open after the writer and document are disposed, so
                        ' the caller can still read the stamped PDF.
                        writer.SetCloseStream(False)

                        Dim document As New Document(pdfDoc)

                        ' Add the watermark text
                        Dim font As PdfFont = PdfFontFactory.CreateFont(FontProgramFactory.CreateFont("Helvetica"))

                        ' The same paragraph is built once and reused on every page.
                        ' GetTrackingTypeText throws for an unsupported TrackingType, and that
                        ' throw lands in this method's catch.
                        Dim paragraph = New Paragraph(GetTrackingTypeText(Me.TrackingType, "Tracking#") & JobStatus.BarCode).SetFont(font).SetFontSize(12)

                        ' Iterate through each page in the document
                        Dim n As Integer = pdfDoc.GetNumberOfPages()
                        For i As Integer = 1 To n
                            Dim page As PdfPage = pdfDoc.GetPage(i)

                            ' Create a canvas to draw on the page
                            Dim canvas As PdfCanvas = New PdfCanvas(page.NewContentStreamBefore(), New PdfResources(), pdfDoc)

                            ' Check if the page is valid
                            If page Is Nothing Then
                                ' A missing page only records a message and skips to the next
                                ' page; IsSuccess is still set to True once the loop ends.
                                result.Message = "The page tree is broken in the source PDF document."
                                Continue For
                            End If

                            ' Get the page dimensions
                            Dim pageSize = page.GetPageSize()

                            ' Calculate the position for the URL
                            Dim leftMargin = document.GetLeftMargin()
                            Dim rightMargin = document.GetRightMargin()
                            Dim topMargin = document.GetTopMargin()
                            Dim bottomMargin = document.GetBottomMargin()

                            ' Coordinates of the page boundaries
                            Dim left = pageSize.GetLeft()
                            Dim right = pageSize.GetRight()
                            Dim top = pageSize.GetTop()
                            Dim bottom = pageSize.GetBottom()

                            ' Default to Top-Right if conditions are not met
                            Dim position = New Point(right - rightMargin, top - topMargin)
                            ' Worked example with iText's default 36-point Document margins on a
                            ' 612x792 page: the default is top-right (576, 756), Bottom/Left gives
                            ' (36, 36), and Bottom/Right gives (576, 36). A vertical or horizontal
                            ' value other than those matched keeps the top-right default.
                            Select Case JobStatusMergeRequest.VerticalAlignment
                                Case VerticalAlignmentType.Bottom
                                    Select Case JobStatusMergeRequest.HorizontalAlignment
                                        Case HorizontalAlignmentType.Left
                                            position = New Point(left + leftMargin, bottom + bottomMargin)
                                        Case HorizontalAlignmentType.Right
                                            position = New Point(right - rightMargin, bottom + bottomMargin)
                                    End Select
                                Case VerticalAlignmentType.Top
                                    Select Case JobStatusMergeRequest.HorizontalAlignment
                                        Case HorizontalAlignmentType.Left
                                            position = New Point(left + leftMargin, top - topMargin)
                                        Case HorizontalAlignmentType.Right
                                            position = New Point(right - rightMargin, top - topMargin)
                                    End Select
                            End Select

                            ' Only Right alignment right-justifies the text. Every other
                            ' horizontal value uses LEFT, including cases where the point stayed
                            ' at the top-right default.
                            Dim textAlign = If(JobStatusMergeRequest.HorizontalAlignment = HorizontalAlignmentType.Right, TextAlignment.RIGHT, TextAlignment.LEFT)

                            ' Add the URL to the bottom margin
                            Dim watermarkCanvas As New PdfCanvas(page)

                            watermarkCanvas.SetFillColor(ColorConstants.BLACK)

                            ' Half fill opacity applies to the label drawn on this page's canvas,
                            ' which leaves the underlying content visible beneath it.
                            Dim transparency = New PdfExtGState().SetFillOpacity(0.5F)
                            watermarkCanvas.SetExtGState(transparency)

                            Dim canvasContainer = New iText.Layout.Canvas(watermarkCanvas, pdfDoc.GetDefaultPageSize())

                            ' With VerticalAlignment.TOP, the point is the top edge of the text,
                            ' so the label hangs downward from it. This holds even for bottom
                            ' placements, where it sits below the bottom margin line.
                            canvasContainer.ShowTextAligned(paragraph, position.GetX(), position.GetY(), 1, textAlign, VerticalAlignment.TOP, 0).Close()

                            watermarkCanvas.SaveState()
                            watermarkCanvas.RestoreState()
                        Next

                        ' Closing the document writes the complete stamped PDF into outputStream;
                        ' without it the truncated stream would stay empty.
                        pdfDoc.Close()


                        result.IsSuccess = True
                    End Using
                End Using
            End Using
        Catch ex As Exception
            result.Message = ex.Message

            Dim ty As String = GetTrackingTypeText(Me.TrackingType, "Tracking")

            ' The tracking-type word is passed twice because the message template names the
            ' typeText placeholder twice.
            Logger.LogError(ex, "MailStatus Transaction Log: {TransactionID}; Error embedding USPS {typeText} Number in PDF for Job ID {JobStatus.ID} with {typeText} Number {JobStatus.BarCode}.; {result.Message}", TransactionID, ty, JobStatus.ID, ty, JobStatus.BarCode, result.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Streams the file at jobProofUrl into outputStream through FileHelper. A ReturnCode of 0
    ''' means success. The Uri-typed result is used only for IsSuccess and Message.
    ''' </summary>
    Private Function DownloadJobProof(outputStream As Stream, jobProofUrl As Uri, JobStatus As JobStatusRequest) As PFResult
        Dim fh As New FileHelper()
        Dim result As New PFResult(Of Uri)
        Try
            Dim fileResult = fh.GetFileAsMemoryStream(jobProofUrl.AbsoluteUri, outputStream)
            ' Any non-zero ReturnCode is reported with the helper's own error message, and nothing
            ' is logged for that case.
            If fileResult.ReturnCode = 0 Then
                result.IsSuccess = True
            Else
                result.Message = fileResult.ErrorMessage
            End If
        Catch ex As Exception
            result.Message = ex.Message
            Logger.LogError(ex, "MailStatus Transaction Log: {0}; Error downloading job status proof for Job ID {1}; {2}", TransactionID, JobStatus.ID, result.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rewrites the downloaded proof in outputStream. It finds the watermark image by matching
    ''' image resource names on later pages against those on page 1. It then swaps that XObject for
    ''' the replacement bytes on pages 2..n and finally removes page 1. Success requires at least
    ''' one replacement.
    ''' </summary>
    Private Function SanitizeJobProof(outputStream As MemoryStream, JobStatus As JobStatusRequest) As PFResult

        Dim result As New PFResult
        Try
            outputStream.Position = 0

            Using writer As New PdfWriter(outputStream)
                Using pdfDoc As New PdfDocument(New PdfReader(outputStream), writer)
                    ' Leaves the memory stream open so the caller can rewind it and pass it on to
                    ' EmbedTrackingNumber.
                    writer.SetCloseStream(False)

                    ' Keyed by 1-based page number. The later lookups imagesPerPage(1) and
                    ' imagesPerPage(i) depend on pages being added in order 1..n.
                    Dim imagesPerPage As New Dictionary(Of Integer, List(Of ImageRenderInfo))
                    Try
                        For page As Integer = 1 To pdfDoc.GetNumberOfPages
                            Dim images As New List(Of ImageRenderInfo)
                            Dim listener As IEventListener = New ImageRenderListener(images)
                            Dim processor As PdfCanvasProcessor = New PdfCanvasProcessor(listener)
                            Try
                                processor.ProcessPageContent(pdfDoc.GetPage(page))
                            Catch ex As Exception
                                result.Message = "Exception caught in ProcessPageContent"
                                Return result
                            End Try
                            imagesPerPage.Add(page, images)
                        Next
                    Catch ex As Exception
                        result.Message = "Exception caught in ProcessPageContent"
                        Return result
                    End Try

                    ' A PDF with no pages has no key 1, so the lookup throws here and the outer
                    ' catch reports it. The query is re-evaluated for each Any check below.
                    Dim firstPageImageNameString = From x In imagesPerPage(1)
                                                   Select x.GetImageResourceName().GetValue()
                    ' MailStatus Proof Documents always have a watermark image on a page after the first page
                    Dim firstPageWatermark As ImageRenderInfo = Nothing

                    ' Find the watermark image on one of the subsequent pages
                    If imagesPerPage.Count > 1 Then

                        ' Each later page must contain exactly one image whose resource name also
                        ' appears among page 1's images. Zero or several matches on any page
                        ' throws. When every page conforms, the match from the last page is kept,
                        ' e.g. page 3's match in a 3-page proof.
                        For i = 2 To imagesPerPage.Count
                            Dim pageXImages As List(Of ImageRenderInfo) = imagesPerPage(i)


                            Dim results = From x In pageXImages
                                          Where firstPageImageNameString.Any(Function(resName) resName = x.GetImageResourceName().GetValue())

                            If results.Count = 1 Then
                                firstPageWatermark = results.First()
                            Else
                                Throw New Exception("The document is non conforming, cannot locate the proof watermark. Feature is currently unavailable.")
                            End If

                        Next
                    Else
                        Throw New Exception("The document is non conforming, it should have more than one page. Feature is currently unavailable.")
                    End If

                    ' Determine the watermark key name
                    Dim watermarkKeyName As String = String.Empty
                    ' The key name is computed but the replacement below works from the PdfName
                    ' itself.
                    If Not (firstPageWatermark Is Nothing) Then
                        watermarkKeyName = firstPageWatermark.GetImageResourceName().GetValue()
                    End If

                    ' Hide the images from each the cart image FROM all the pages past the first (first page never got cart image hence no substitution needed)
                    Dim seekingName As PdfName = Nothing
                    Dim foundImage As Boolean = False
                    If Not firstPageWatermark Is Nothing Then
                        seekingName = firstPageWatermark.GetImageResourceName()

                        Dim n As Integer = imagesPerPage.Count
                        ' Scans every original page 2..n; foundImage is set once any page had
                        ' the watermark replaced.
                        For p As Integer = 2 To n
                            ' Passes the page's resources dictionary. ReplaceImage looks inside it
                            ' for a Resources entry first and otherwise reads its XObject entry
                            ' directly.
                            Dim Catalog = pdfDoc.GetPage(p).GetResources.GetPdfObject
                            ' OrElse with the call written first ensures every page is still
                            ' processed after one replacement succeeds.
                            foundImage = ReplaceImage(Catalog, pdfDoc, seekingName, _1x1Bytes) OrElse foundImage
                        Next
                    End If

                    ' Removal happens after replacement, so the loop above could still address
                    ' pages by their original numbers 2..n.
                    pdfDoc.RemovePage(1)

                    pdfDoc.Close()

                    ' When no page had the name in an XObject dictionary, the rewritten PDF is
                    ' already in the stream but the result reports failure.
                    If foundImage Then
                        result.IsSuccess = True
                    Else
                        result.Message = $"Unable to locate and remove watermark from Proof PDF."
                    End If

                End Using
            End Using

        Catch ex As Exception
            result.Message = ex.Message
            Logger.LogError(ex, "MailStatus Transaction Log: {0}; Error occurred when trying to clean the Proof PDF for Job ID {1}; {2}", TransactionID, JobStatus.ID, result.Message)
        End Try


        Return result

    End Function

    ''' <summary>
    ''' Replaces the XObject entry named seekingName with a new image built from img, in pg's
    ''' XObject dictionary and recursively in nested form XObjects. Returns True if any level made a
    ''' replacement. Direct (non-indirect) entries are skipped because their subtype is read through
    ''' the object number.
    ''' </summary>
    Private Function ReplaceImage(pg As PdfDictionary, pdfDoc As PdfDocument, seekingName As PdfName, img As Byte()) As Boolean
        Dim foundImage As Boolean = False
        Dim resources As PdfDictionary = pg.Get(PdfName.Resources)
        If resources Is Nothing Then
            ' Falls back to a typed lookup when the plain Get returned nothing usable as a
            ' dictionary.
            resources = pg.GetAsDictionary(PdfName.Resources)
        End If
        Dim pdfDictionary As PdfDictionary
        If resources Is Nothing Then
            ' With no Resources entry, pg itself is treated as the resources dictionary and its
            ' XObject entry is read.
            pdfDictionary = pg.Get(PdfName.XObject)
        Else
            pdfDictionary = resources.GetAsDictionary(PdfName.XObject)
        End If

        If pdfDictionary IsNot Nothing Then
            ' Get the original object
            For Each key In pdfDictionary.KeySet()
                Dim source = pdfDictionary.Get(key)

                If Not source.IsIndirect Then
                    ' Skip objects that are not indirect references
                    Continue For
                End If

                Dim indRef As PdfIndirectReference = source.GetIndirectReference()
                If indRef Is Nothing Then
                    ' Skip objects that are not indirect references
                    Continue For
                End If

                Dim referred As PdfObject = indRef.GetRefersTo()

                ' The dictionary is loaded by object number so its Subtype can tell images from
                ' forms.
                Dim ind As PdfDictionary = pdfDoc.GetPdfObject(indRef.GetObjNumber())
                Dim subtype As PdfName = ind.GetAsName(PdfName.Subtype)

                If PdfName.Image.Equals(subtype) Then
                    ' Replace the image with the specified image
                    If pdfDictionary.ContainsKey(seekingName) Then
                        ' The swap is keyed by seekingName, not by the current key. Any image
                        ' entry in a dictionary that also holds seekingName triggers it, e.g.
                        ' scanning key Im1 when Im3 is sought replaces Im3.
                        Dim imageData As ImageData = ImageDataFactory.Create(img)
                        Dim image As New PdfImageXObject(imageData)
                        pdfDictionary.Put(seekingName, image.GetPdfObject())
                        foundImage = True
                        ' One replacement per dictionary is enough, so scanning stops; forms met
                        ' earlier in the loop have already been searched.
                        Exit For
                    End If
                ElseIf PdfName.Form.Equals(subtype) Then
                    ' Recursively process form XObjects
                    If ReplaceImage(ind, pdfDoc, seekingName, img) Then
                        foundImage = True
                    End If
                End If
            Next
        End If

        Return foundImage
    End Function

    ''' <summary>
    ''' Maps a case-sensitive label key to wording from the instance's TrackingType. For example,
    ''' "Tracking#" with Tracing gives "USPS Tracing IMB#: ", and "tracking" with Tracking gives
    ''' "tracking". An unknown key or tracking type throws.
    ''' </summary>
    Private Function GetTrackingTypeText(type As TrackingType, targetText As String)
        If targetText = "Tracking#" Then
            Select Case Me.TrackingType
                Case TrackingType.Tracking
                    Return "USPS Tracking #: "
                Case TrackingType.Tracing
                    Return "USPS Tracing IMB#: "
                Case Else
                    Throw New Exception($"Unsupported Tracking Type [{Me.TrackingType}] in Append Letter Helper.")
            End Select
        ElseIf targetText = "tracking" Then
            Select Case Me.TrackingType
                Case TrackingType.Tracking
                    Return "tracking"
                Case TrackingType.Tracing
                    Return "tracing"
                Case Else
                    Throw New Exception($"Unsupported Tracking Type [{Me.TrackingType}] in Append Letter Helper.")
            End Select
        ElseIf targetText = "Tracking" Then
            Select Case Me.TrackingType
                Case TrackingType.Tracking
                    Return "Tracking"
                Case TrackingType.Tracing
                    Return "Tracing"
                Case Else
                    Throw New Exception($"Unsupported Tracking Type [{Me.TrackingType}] in Append Letter Helper.")
            End Select
        End If

        ' Reached only when targetText matched none of the three exact keys; "TRACKING", for
        ' instance, ends here.
        Throw New Exception($"Unsupported Tracking text [{targetText}] in Append Letter Helper.")
    End Function

    ''' <summary>
    ''' Canvas listener that gathers every image render event of a processed page into a list
    ''' supplied by the caller.
    ''' </summary>
    Class ImageRenderListener
        Implements IEventListener

        Private ReadOnly imageList As List(Of ImageRenderInfo)

        ''' <summary>
        ''' The list is shared, not copied, so the caller's list is what fills up as
        ''' ProcessPageContent runs.
        ''' </summary>
        Public Sub New(ByRef imageList As List(Of ImageRenderInfo))
            If imageList Is Nothing Then Throw New ArgumentNullException("imageList")
            Me.imageList = imageList
        End Sub

        ''' <summary>
        ''' Returning Nothing here and from the interface implementation means iText sends all event
        ''' types, so EventOccurred does its own filtering.
        ''' </summary>
        Public Function GetSupportedEvents() As ICollection(Of EventType)
            Return Nothing
        End Function

        ''' <summary>
        ''' Keeps only image events; text, path and clip events fall through unrecorded.
        ''' </summary>
        Private Sub EventOccurred(data As IEventData, type As EventType) Implements IEventListener.EventOccurred
            Dim renderInfo As ImageRenderInfo = Nothing
            If TypeOf (data) Is ImageRenderInfo Then
                renderInfo = CType(data, ImageRenderInfo)
                imageList.Add(renderInfo)
            End If
        End Sub

        Private Function IEventListener_GetSupportedEvents() As ICollection(Of EventType) Implements IEventListener.GetSupportedEvents
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Public entry point. It writes either the stored original letter or the sanitized proof into
    ''' outputStream and optionally stamps it. The stored letter is used only when the job ID is in
    ''' jobsSendMailInfo and the matching blob exists. Otherwise the proof path runs, which at
    ''' runtime requires outputStream to be a MemoryStream.
    ''' </summary>
    Public Async Function ProcessOriginalLetterOrSanitizeJobProof(blobService As IBlobService, outputStream As Stream, jobStatus As JobStatusRequest, MailStatusRequest As MailStatusMergeLetterRequest, jobsSendMailInfo As IDictionary(Of Integer, SendMail.SendMailItem)) As Task(Of PFResult)

        Dim SendMailItem As SendMail.SendMailItem = Nothing
        If jobsSendMailInfo.ContainsKey(jobStatus.ID) Then
            SendMailItem = jobsSendMailInfo(jobStatus.ID)
        End If


        Dim fileDefinition As AzureFileDefinition = Nothing
        If Not SendMailItem Is Nothing Then
            ' The blob location is derived from the "mailings" container, the send-mail item's ID
            ' and creation time, and the job ID.
            fileDefinition = SendMailAzureOutputHelper.AzureFileDefinition("mailings", SendMailItem.ID, SendMailItem.CreatedOn, jobStatus.ID)
        End If

        ' AndAlso skips the blob existence check entirely when no send-mail item, and so no file
        ' definition, was found.
        Dim ori_Letter_Exists As Boolean = Not fileDefinition Is Nothing AndAlso Await blobService.ExistsAsync(New GetBlobRequest(fileDefinition), Threading.CancellationToken.None)

        If ori_Letter_Exists Then
            Dim pfResult As New PFResult
            ' The downloaded blob is copied into outputStream and rewound, because
            ' EmbedTrackingNumber reads from the current position.
            Using resp As DownloadBlobResponse = Await blobService.DownloadAsync(New DownloadBlobRequest(fileDefinition))
                Await resp.Content.CopyToAsync(outputStream)
                outputStream.Position = 0
                ' Without embedding, the copied letter is returned as is and counts as success.
                If MailStatusRequest.EmbedTrackingNumber Then
                    Dim result As PFResult = EmbedTrackingNumber(outputStream, MailStatusRequest, jobStatus)
                    If result.IsSuccess Then
                        pfResult.IsSuccess = True
                    Else
                        Dim te As String = GetTrackingTypeText(Me.TrackingType, "tracking")
                        pfResult.Message = $"Failed to embed {te} number in original letter for Job ID {jobStatus.ID}. Problem: {result.Message}"
                    End If
                Else
                    pfResult.IsSuccess = True
                End If
            End Using
            Return pfResult
        End If

        ' Reached only when no original letter is stored for this job.
        Return Await DownloadAndSanitizeJobProof(outputStream, jobStatus, MailStatusRequest)
    End Function

    ''' <summary>
    ''' Runs up to 5 attempts each for the proof URL and for the download, then sanitizes and
    ''' optionally stamps. The returned message says which stage failed.
    ''' </summary>
    Private Async Function DownloadAndSanitizeJobProof(outputStream As MemoryStream, jobStatus As JobStatusRequest, MailStatusRequest As MailStatusMergeLetterRequest) As Task(Of PFResult)
        Dim tryCount As Integer = 0
        Dim x As New PFResult
        Dim jobProof As PFResult(Of Uri)
        Do
            If tryCount > 0 Then
                ' The asynchronous 5-second wait applies only before the second to fifth URL
                ' attempts, so a first success has no delay.
                Await Task.Delay(5000)
            End If

            ' First get the URL to the Click 2 Mail Status Proof. Use the Embedded Tracking Number (IMB ID#) to form the PDF Watermark.
            ' Additionally a seperate pdf watermark is embedded at the bottom of the pdf
            jobProof = Me.GetJobProofDocumentUrl(Me.C2MRestUrl, Me.C2MAuthInfo, jobStatus.ID)
            tryCount = tryCount + 1
        Loop While tryCount < 5 AndAlso Not jobProof.IsSuccess

        '    Download the original Mailing Status Proof that generated by C2M.
        If jobProof.IsSuccess Then
            Dim jobProofUri As Uri = jobProof.Value
            tryCount = 0
            Dim fileDownload As PFResult
            Do
                If tryCount > 0 Then
                    Threading.Thread.Sleep(5000)
                End If
                fileDownload = Me.DownloadJobProof(outputStream, jobProofUri, jobStatus)
                ' Retries continue only while the download both failed and left the stream empty.
                ' A failed attempt that wrote partial bytes ends the loop, and the synchronous
                ' Sleep above blocks the thread between attempts.
                tryCount = tryCount + 1
            Loop While tryCount < 5 AndAlso Not fileDownload.IsSuccess AndAlso (outputStream.Length = 0)

            'Sanitize the downloaded file.
            If fileDownload.IsSuccess Then
                ' Sanitizing rewrites the stream in place, dropping page 1 and replacing the
                ' watermark, before any stamping happens.
                Dim sanitized As PFResult = SanitizeJobProof(outputStream, jobStatus)
                If sanitized.IsSuccess Then
                    ' Embed tracking number into the PDF for later return to liasoins
                    If MailStatusRequest.EmbedTrackingNumber Then
                        ' Rewound because sanitizing leaves the stream positioned after the
                        ' written PDF, while embedding reads from the current position.
                        outputStream.Position = 0
                        Dim result As PFResult = EmbedTrackingNumber(outputStream, MailStatusRequest, jobStatus)
                        If result.IsSuccess Then
                            x.IsSuccess = True
                        Else
                            Dim te As String = GetTrackingTypeText(Me.TrackingType, "tracking")
                            x.Message = $"Failed to embed {te} number in sanitized mail status proof for Job ID {jobStatus.ID}. Problem: {result.Message}"
                        End If
                    Else
                        x.IsSuccess = True
                    End If

                Else
                    x.Message = $"Failed to sanitize mail status proof for Job ID {jobStatus.ID}. Problem: {sanitized.Message}"
                End If
            Else
                x.Message = $"Failed to download mail status proof for Job ID {jobStatus.ID} after 5 attempts. Problem: {fileDownload.Message}"
            End If
        Else
            x.Message = $"Failed to get mail status proof URL for Job ID {jobStatus.ID} after 5 attempts. Problem: {jobProof.Message}"
        End If

        Return x
    End Function

End Class
