' Merges local PDF files, keyed by recipient, into one output file and writes each source's page
' count directly onto the input entries' file definitions. Entries are processed in the
' dictionary's enumeration order, and failed entries are skipped. SetPageCount does the counting
' on its own without writing any output.
Imports Alvinex.Core.Models.Common
Imports iText.Kernel.Pdf
Imports System.IO
Imports iText.Kernel.Utils
Imports Alvinex.Core.Extensions

Public Class PdfMergeHelper(Of TLetterRecipient As LetterRecipientBase)

    ''' <summary>
    ''' Success means at least one file was merged. Any exception deletes the output file, marks the
    ''' result as failed and copies the message, but page counts already set on earlier entries
    ''' remain.
    ''' </summary>
    Public Function MergePdfFilesAndSetPageCount(Of T As CorePFResult(Of FileDefinition))(ByRef inputFilesResults As IDictionary(Of TLetterRecipient, T), outputFile As String) As CorePFResult
        Dim result = New CorePFResult()
        Dim mergedPdfResult As Boolean = False

        Try
            Using destinationDocument As New PdfDocument(New PdfWriter(outputFile))
                Dim mergerProperties = New PdfMergerProperties
                ' Scripts and structure tags are left out of the merged file while outlines are
                ' kept, and the merger closes each source once it is merged.
                mergerProperties.SetMergeScripts(False)
                mergerProperties.SetMergeTags(False)
                mergerProperties.SetMergeOutlines(True)
                mergerProperties.SetCloseSrcDocuments(True)
                Dim merger As New PdfMerger(destinationDocument, mergerProperties)

                For Each item In inputFilesResults

                    If item.Value.IsSuccess Then
                        Using sourceDocument = New PdfDocument(New PdfReader(item.Value.Value.FullPath).TryToUnlockPdf())
                            ' The count is written to the caller's FileDefinition before merging,
                            ' so it is set even if that merge then fails.
                            item.Value.Value.PageCount = sourceDocument.GetNumberOfPages
                            merger.Merge(sourceDocument, 1, item.Value.Value.PageCount)
                            sourceDocument.Close()
                        End Using

                        mergedPdfResult = True
                    End If

                Next
                destinationDocument.Close()
            End Using

        Catch ex As Exception
            File.Delete(outputFile)
            mergedPdfResult = False
            result.Message = ex.Message
        End Try

        result.IsSuccess = mergedPdfResult
        Return result
    End Function

    Public Function SetPageCount(Of T As CorePFResult(Of FileDefinition))(ByRef inputFilesResults As IDictionary(Of TLetterRecipient, T)) As CorePFResult
        Dim result = New CorePFResult()
        Dim successUnlock As Boolean = False

        Try

            For Each item In inputFilesResults

                If item.Value.IsSuccess Then

                    Using pdfDocument = New PdfDocument(New PdfReader(item.Value.Value.FullPath).TryToUnlockPdf())
                        item.Value.Value.PageCount = pdfDocument.GetNumberOfPages
                        pdfDocument.Close()
                        ' Success becomes true once any file is counted; a later exception resets
                        ' it to false.
                        successUnlock = True
                    End Using

                End If

            Next

        Catch exFile As Exception
            successUnlock = False
            result.Message = exFile.Message
        End Try

        result.IsSuccess = successUnlock

        Return result
    End Function

End Class
