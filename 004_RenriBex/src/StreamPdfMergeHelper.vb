' Appends every page of a source PDF stream to a target PDF stream in place. The target's bytes
' from its current position are buffered, the target is truncated, and the merged document is
' written back into it.
Imports System.IO
Imports iText.Kernel.Pdf
Imports iText.Kernel.Utils
Imports Alvinex.Core.Extensions

Public Class StreamPdfMergeHelper

    Sub MergePdfStreamsAndSetPageCount(source As Stream, target As Stream)

        Using targetCopy As MemoryStream = New MemoryStream()
            target.CopyTo(targetCopy)
            ' The target is truncated only after the copy, because the buffered bytes are then the
            ' reader's only input.
            target.SetLength(0)
            targetCopy.Position = 0

            Using targetWriter As PdfWriter = New PdfWriter(target)

                Using targetDoc As PdfDocument = New PdfDocument(New PdfReader(targetCopy), targetWriter)

                    Dim merger = New PdfMerger(targetDoc)

                    Using sourceDoc As PdfDocument = New PdfDocument(New PdfReader(source).TryToUnlockPdf())
                        Dim sourceEndPage = sourceDoc.GetNumberOfPages
                        merger.Merge(sourceDoc, 1, sourceEndPage)
                        sourceDoc.Close()
                    End Using
                End Using
            End Using
        End Using

    End Sub

End Class
