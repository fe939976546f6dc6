' Works out, page by page, whether a PDF must be rotated or resized to fit one target paper size,
' then rewrites the blob in storage to apply those changes. GetTweaks records a tweak only for
' pages that need one, plus two flags for the whole document. Scale downloads the blob and
' computes the tweaks itself when none are passed in. It redraws each tweaked page on a new
' target-sized page and copies the other pages unchanged.
Imports System.IO
Imports Alvinex.Core
Imports Alvinex.Core.Models.Utilities
Imports iText.Kernel.Geom
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas
Imports Alvinex.Core.Extensions
Imports iText.Kernel.Pdf.Xobject

Public Class PdfDocumentRescalingHelper

    ''' <summary>
    ''' These Letter defaults are always replaced, because the constructor body runs after the field
    ''' initializers and sets both fields.
    ''' </summary>
    Private ReadOnly _defaultPageWidth As Single = PageSize.LETTER.GetWidth()
    Private ReadOnly _defaultPageHeight As Single = PageSize.LETTER.GetHeight()
    Private ReadOnly _blobService As BlobStorage.IBlobService
    ''' <summary>
    ''' When False, the only tweaks recorded are exact-fit pages whose size is the target swapped,
    ''' so no page is ever scaled.
    ''' </summary>
    Private ReadOnly _scalePermitted As Boolean

    ''' <summary>
    ''' Inches become PDF points at 72 per inch, rounded up: 8.5 by 11 inches gives 612 by 792, and
    ''' 8.27 inches gives ceiling(595.44) = 596.
    ''' </summary>
    Public Sub New(blobService As BlobStorage.IBlobService, targetWidthInInches As Single, targetHeightInInches As Single, scalePermitted As Boolean)

        ' Target dimensions are effectively the only supported sizes
        ' They reflect the physical paper sizes to which we would print particular DOS documents
        _defaultPageWidth = CSng(Math.Ceiling(targetWidthInInches * 72))
        _defaultPageHeight = CSng(Math.Ceiling(targetHeightInInches * 72))
        _blobService = blobService
        _scalePermitted = scalePermitted
    End Sub


    ''' <summary>
    ''' The reader goes through the TryToUnlockPdf extension before the document opens, and the
    ''' document is disposed once the tweaks are built.
    ''' </summary>
    Public Function GetTweaks(sourceFileStream As IO.Stream) As PdfUtilities.DocumentTweakSummary

        Using docToScale As PdfDocument = New PdfDocument(New PdfReader(sourceFileStream).TryToUnlockPdf())
            Return GetTweaks(docToScale)
        End Using

    End Function

    Public Function GetTweaks(pdfDocument As PdfDocument) As PdfUtilities.DocumentTweakSummary

        ' Keys are 1-based page numbers, matching the lookup Scale makes as it walks the source
        ' pages; a page with no entry is copied unchanged.
        Dim pageTweaks As Dictionary(Of Integer, PdfUtilities.PageTweak) = New Dictionary(Of Integer, PdfUtilities.PageTweak)
        Dim needsRotation As Boolean = False
        Dim needsResize As Boolean = False

        Try
            Dim defaultDocumentWidth As Single = _defaultPageWidth
            Dim defaultDocumentHeight As Single = _defaultPageHeight

            For pageNumber As Integer = 1 To pdfDocument.GetNumberOfPages()
                Dim page As PdfPage = pdfDocument.GetPage(pageNumber)
                Dim tweakForPage As PdfUtilities.PageTweak = Nothing
                Dim pageRotation As Integer = page.GetRotation()

                ' The sizes include the page's /Rotate, so a portrait sheet rotated by 90 reads as
                ' landscape here.
                Dim croppedDimensions As Rectangle = page.GetPageSizeWithRotation()
                Dim currentPageWidth = croppedDimensions.GetWidth()
                Dim currentPageHeight = croppedDimensions.GetHeight()

                'Deal with the most common scenario (landscape to portrait rotation) first since that's most likely
                Dim mediaBox = page.GetPageSize()


                ' The branches are tried in order and the first match wins. A rotated page that
                ' already shows the target swapped (792x612 against 612x792) is marked as target
                ' size at scale 1. An unrotated portrait page that is smaller in either dimension
                ' is scaled by min(W/w, H/h): 500x700 on 612x792 gives min(1.224, 1.131) = 1.131.
                If pageRotation <> 0 AndAlso currentPageWidth = defaultDocumentHeight AndAlso
                currentPageHeight = defaultDocumentWidth Then
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=True, rotate:=0, scale:=1)

                ElseIf _scalePermitted AndAlso pageRotation <> 0 AndAlso currentPageWidth > currentPageHeight Then
                    ' A rotated page that reads as landscape is fitted to the swapped target:
                    ' 1224x792 against 612x792 gives min(792/1224, 612/792) = min(0.647, 0.773) =
                    ' 0.647.
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=0, scale:=Math.Min(defaultDocumentHeight / currentPageWidth, defaultDocumentWidth / currentPageHeight))

                ElseIf _scalePermitted AndAlso currentPageWidth > currentPageHeight AndAlso
                       currentPageWidth <= defaultDocumentWidth AndAlso currentPageHeight < defaultDocumentHeight Then
                    ' The page stays at scale 1 but is marked as not target size, which lets Scale
                    ' compute centring offsets for it.
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=False, scale:=1)

                ElseIf _scalePermitted AndAlso pageRotation = 180 AndAlso currentPageWidth < currentPageHeight AndAlso
                      (currentPageWidth < defaultDocumentWidth OrElse currentPageHeight < defaultDocumentHeight) Then
                    'scale to fit target size, but lengthwise in portrait mode
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=False, scale:=Math.Min(defaultDocumentWidth / currentPageWidth, defaultDocumentHeight / currentPageHeight))

                ElseIf _scalePermitted AndAlso pageRotation > 0 AndAlso currentPageWidth < currentPageHeight AndAlso
                    (currentPageWidth < defaultDocumentWidth OrElse currentPageHeight < defaultDocumentHeight) Then
                    'scale to fit target size, but lengthwise in portrait mode
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=pageRotation, scale:=Math.Min(defaultDocumentWidth / currentPageWidth, defaultDocumentHeight / currentPageHeight))

                ElseIf _scalePermitted AndAlso currentPageWidth < currentPageHeight AndAlso
                    (currentPageWidth < defaultDocumentWidth OrElse currentPageHeight < defaultDocumentHeight) Then
                    'scale to fit target size, but lengthwise in portrait mode
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=False, scale:=Math.Min(defaultDocumentWidth / currentPageWidth, defaultDocumentHeight / currentPageHeight))

                ElseIf currentPageWidth > currentPageHeight AndAlso currentPageWidth = defaultDocumentHeight AndAlso
                       currentPageHeight = defaultDocumentWidth Then

                    ' An unrotated landscape page that is exactly the target swapped keeps its
                    ' size and is only turned by 90 degrees.
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=True, rotate:=90, scale:=1)

                ElseIf _scalePermitted AndAlso currentPageWidth > currentPageHeight AndAlso
                      (currentPageWidth > defaultDocumentWidth OrElse currentPageHeight > defaultDocumentHeight) Then
                    'scale DOWN to fit target size, but lengthwise in portrait mode
                    tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=90, scale:=Math.Min(defaultDocumentHeight / currentPageWidth, defaultDocumentWidth / currentPageHeight))

                ElseIf _scalePermitted Then
                    ' This is the fallback for any other oversized page: 1000x1200 on 612x792
                    ' gives min(0.612, 0.66) = 0.612. A page that fits and matched nothing above
                    ' gets no tweak.
                    If (currentPageWidth > defaultDocumentWidth OrElse currentPageHeight > defaultDocumentHeight) Then
                        tweakForPage = New PdfUtilities.PageTweak(isTargetSize:=False, rotate:=False, scale:=Math.Min(defaultDocumentWidth / currentPageWidth, defaultDocumentHeight / currentPageHeight))
                    End If


                End If

                If tweakForPage IsNot Nothing Then
                    pageTweaks.Add(pageNumber, tweakForPage)
                    ' Both flags cover the whole document, so a single page needing rotation, or a
                    ' single tweak off target size, sets them.
                    If tweakForPage.Rotate AndAlso Not needsRotation Then
                        needsRotation = True
                    End If
                    If Not tweakForPage.IsTargetSize AndAlso Not needsResize Then
                        needsResize = True
                    End If
                End If

            Next

        Catch ex As Exception
            Throw
        End Try

        Return New PdfUtilities.DocumentTweakSummary() With {.PageTweaks = pageTweaks, .NeedsRotation = needsRotation, .NeedsResize = needsResize}
    End Function

    ''' <summary>
    ''' If the blob is missing, or no page has a tweak, nothing is saved. Otherwise the rebuilt PDF
    ''' replaces the blob under the same container and name.
    ''' </summary>
    Public Async Function Scale(sourceFile As BlobStorage.DownloadBlobRequest, Optional pageTweaks As PdfUtilities.DocumentTweakSummary = Nothing) As Task

        Dim hasPage As Boolean = False
        Dim blobName = sourceFile.Blob

        Dim fileType As String = String.Empty

        ' The content is buffered in memory because it is read twice, once for the tweaks and once
        ' for the rebuild, and each read first rewinds it to 0.
        Using sourceFileStream As MemoryStream = New MemoryStream()
            Using downloadResponse As BlobStorage.DownloadBlobResponse = Await _blobService.DownloadAsync(sourceFile)
                If downloadResponse.Exists Then
                    hasPage = True
                    fileType = downloadResponse.ContentType
                    downloadResponse.Content.CopyTo(sourceFileStream)
                    sourceFileStream.Position = 0
                    If pageTweaks Is Nothing Then
                        pageTweaks = GetTweaks(sourceFileStream)
                    End If
                End If
            End Using

            If hasPage Then

                Dim targetWidth = _defaultPageWidth
                Dim targetHeight = _defaultPageHeight

                If pageTweaks.PageTweaks.Any() Then
                    sourceFileStream.Position = 0
                    Using docToScale As PdfDocument = New PdfDocument(New PdfReader(sourceFileStream).TryToUnlockPdf())

                        Using scaledFileStream As MemoryStream = New MemoryStream()
                            Using writer As PdfWriter = New PdfWriter(scaledFileStream)
                                Using scaledDoc As PdfDocument = New PdfDocument(writer)
                                    ' This keeps the memory stream open after scaledDoc.Close, so
                                    ' it can be rewound and uploaded.
                                    writer.SetCloseStream(False)
                                    Dim numPages As Integer = docToScale.GetNumberOfPages()
                                    Dim tweakForPage As PdfUtilities.PageTweak = Nothing
                                    For pageNumber As Integer = 1 To numPages
                                        If pageTweaks.PageTweaks.TryGetValue(pageNumber, tweakForPage) Then
                                            Dim page = docToScale.GetPage(pageNumber)
                                            ' The size is read before any rotation change below,
                                            ' so the offsets use the page as the source displayed
                                            ' it.
                                            Dim croppedDimensions As iText.Kernel.Geom.Rectangle = page.GetPageSizeWithRotation()
                                            Dim pageWidth = croppedDimensions.GetWidth()
                                            Dim pageHeight = croppedDimensions.GetHeight()
                                            ' A new target size is built for each page, so one
                                            ' page's Rotate() swap does not carry into the next.
                                            Dim targetSize As PageSize = New PageSize(targetWidth, targetHeight)

                                            ' A tweak with rotation 0 clears the source page's
                                            ' rotation. Any other value is applied and the target
                                            ' is swapped, so 612x792 becomes 792x612. The new page
                                            ' later copies this updated rotation.
                                            If tweakForPage.Rotate Then
                                                If tweakForPage.Rotation = 0 Then
                                                    page.SetRotation(0)
                                                Else
                                                    page.SetRotation(tweakForPage.Rotation)
                                                    targetSize = targetSize.Rotate()
                                                End If

                                            End If

                                            Dim yOffset As Integer = 0
                                            Dim xOffset As Integer = 0

                                            If Not tweakForPage.IsTargetSize OrElse tweakForPage.Rotate Then

                                                If tweakForPage.Scale = 1 Then
                                                    ' Centring applies only to unscaled, unrotated pages
                                                    ' that are not at target size. The offset is half
                                                    ' the gap to the page's top edge, e.g. (792 - 700) /
                                                    ' 2 = 46 points, rounded when stored in the Integer.
                                                    If Not tweakForPage.IsTargetSize AndAlso Not tweakForPage.Rotate AndAlso croppedDimensions.GetTop() <> 0 Then
                                                        yOffset = ((targetSize.GetHeight() - croppedDimensions.GetTop()) / 2)
                                                    End If 'shift it down if there's top margin
                                                    If Not tweakForPage.IsTargetSize AndAlso Not tweakForPage.Rotate AndAlso croppedDimensions.GetRight() <> 0 Then
                                                        xOffset = ((targetSize.GetWidth() - croppedDimensions.GetRight()) / 2)

                                                    End If 'shift it over if there's right margin

                                                End If

                                                Dim handler = New SetPageSizeEventHandler(targetSize)

                                                scaledDoc.AddEventHandler(iText.Kernel.Events.PdfDocumentEvent.START_PAGE, handler)
                                                handler.SetPageDict(docToScale.GetPage(pageNumber).GetPdfObject())
                                            End If

                                            ' A scale handler is registered only when the factor
                                            ' is not 1, in the same way as the page-size handler
                                            ' above.
                                            If tweakForPage.Scale <> 1 Then

                                                Dim scaleDownHandler = New ScaleDownEventHandler(tweakForPage.Scale)
                                                scaledDoc.AddEventHandler(iText.Kernel.Events.PdfDocumentEvent.START_PAGE, scaleDownHandler)
                                                scaleDownHandler.SetPageDict(docToScale.GetPage(pageNumber).GetPdfObject())
                                            End If

                                            ' Importing the source page as a form XObject lets it
                                            ' be drawn with any matrix onto a page of a different
                                            ' size.
                                            Dim xObject As PdfFormXObject = docToScale.GetPage(pageNumber).CopyAsFormXObject(scaledDoc)

                                            ' Add new page and draw to new page
                                            Dim newPage As PdfPage = scaledDoc.AddNewPage()
                                            newPage.SetMediaBox(targetSize)
                                            newPage.SetCropBox(targetSize)
                                            ' The new page takes the source page's rotation, so a
                                            ' turned page is shown on the target paper upright.
                                            newPage.SetRotation(page.GetRotation())

                                            ' xScale, yScale are the multiples you wish to scale width, height by 
                                            Dim pdfCanvas As PdfCanvas = New PdfCanvas(newPage)
                                            ' The matrix [s 0 0 s x y] scales both axes by the
                                            ' same factor and then shifts by the offsets. With
                                            ' scale 0.647 and no offsets, a 1224-point-wide page
                                            ' is drawn about 792 points wide from the lower-left
                                            ' corner.
                                            pdfCanvas.AddXObjectWithTransformationMatrix(xObject, tweakForPage.Scale, 0, 0, tweakForPage.Scale, xOffset, yOffset)
                                        Else
                                            ' Pages with no tweak keep their original size and
                                            ' rotation.
                                            docToScale.CopyPagesTo(pageNumber, pageNumber, scaledDoc)
                                        End If

                                    Next
                                    ' Closing the document finishes writing the PDF into the
                                    ' memory stream before it is flushed, rewound and saved with
                                    ' the content type from the download.
                                    scaledDoc.Close()
                                    Await writer.FlushAsync()
                                    scaledFileStream.Position = 0
                                    Await _blobService.SaveAsync(New BlobStorage.SaveBlobStreamRequest(scaledFileStream, sourceFile.Container, sourceFile.Blob, fileType, True), Threading.CancellationToken.None)
                                End Using
                            End Using
                        End Using

                    End Using

                End If

            End If

        End Using

    End Function

End Class
