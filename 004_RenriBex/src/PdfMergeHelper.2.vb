' Merges local PDF files into one output file and records each source's page count on its own
' FileDefinition, so the caller's entries are updated in place rather than replaced.
Imports iText.Kernel.Utils
Imports iText.Kernel.Pdf
Imports System.IO
Imports Alvinex.Core.Extensions

Public Class PdfMergeHelper

  ''' <summary>
  ''' Entries not marked successful are skipped. IsSuccess is True once any file was merged. On an
  ''' error the partly written output file is deleted and the exception message is returned.
  ''' </summary>
  Public Function MergePdfFilesAndSetPageCount(Of T As PFResult(Of FileDefinition))(ByRef inputFilesResults As IDictionary(Of LetterRecipients, T), outputFile As String) As PFResult
    Dim resultObject = New PFResult
    Dim success = False

    Try
      Using pdfDoc = New PdfDocument(New PdfWriter(outputFile))
        Dim properties = New PdfMergerProperties()
        ' The merged output keeps bookmarks but drops scripts and tag structure, and the merger
        ' closes each source document after merging it.
        properties.SetMergeScripts(False).SetMergeTags(False).SetMergeOutlines(True).SetCloseSrcDocuments(True)
        Dim pdfMerger = New PdfMerger(pdfDoc, properties)

        For Each fileResult In inputFilesResults

          If fileResult.Value.IsSuccess Then
            Using srcDoc = New PdfDocument(New PdfReader(fileResult.Value.Value.FullPath).TryToUnlockPdf)
              fileResult.Value.Value.PageCount = srcDoc.GetNumberOfPages
              pdfMerger.Merge(srcDoc, 1, fileResult.Value.Value.PageCount)
              srcDoc.Close()
            End Using
            success = True
          End If

        Next

        pdfDoc.Close()
      End Using
    Catch ex As Exception
      File.Delete(outputFile)
      success = False
      resultObject.Message = ex.Message
    End Try

    resultObject.IsSuccess = success
    Return resultObject

  End Function

  ''' <summary>
  ''' Reads page counts only and writes them into each successful entry's FileDefinition; IsSuccess
  ''' is True if at least one file was opened without an exception.
  ''' </summary>
  Public Function SetPageCount(Of T As PFResult(Of FileDefinition))(ByRef inputFilesResults As IDictionary(Of LetterRecipients, T)) As PFResult
    Dim resultObject = New PFResult
    Dim success = False

    Try

      For Each fileResult In inputFilesResults

        If fileResult.Value.IsSuccess Then

          Using srcDoc = New PdfDocument(New PdfReader(fileResult.Value.Value.FullPath).TryToUnlockPdf)
            fileResult.Value.Value.PageCount = srcDoc.GetNumberOfPages
            srcDoc.Close()
            success = True
          End Using

        End If

      Next

    Catch ex As Exception
      success = False
      resultObject.Message = ex.Message
    End Try

    resultObject.IsSuccess = success
    Return resultObject

  End Function

End Class
