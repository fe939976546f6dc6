Imports System.IO
Imports System.Threading
Imports Microsoft.Extensions.Logging
Imports Alvinex.Core.BlobStorage

Public Class LetterPersistenceHelper

    ''' <summary>
    ''' Successful letters are renamed in place within the same container, and failed ones are
    ''' deleted. Neither branch rethrows, so the returned task does not show whether the storage
    ''' change happened.
    ''' </summary>
    Public Shared Async Function MoveToMailingStorageStructure(blobService As IBlobService, source As AzureFileDefinition, isSuccess As Boolean, sendMailId As Guid, jobId As Integer, logger As ILogger, Optional cancellationToken As CancellationToken = Nothing) As Task

        If isSuccess Then
            ' Keeps the original folder and extension and replaces only the base name, e.g.
            ' folder/letter.pdf with job 42 becomes folder/<sendMailId>#42.pdf.
            Dim newFileName As String = Path.Combine(Path.GetDirectoryName(source.Blob), $"{sendMailId.ToString()}#{jobId}{Path.GetExtension(source.Blob)}")
            Dim moveBlobRequest As MoveBlobRequest = New MoveBlobRequest(source.Container, source.Blob, newFileName)
            Try
                Await blobService.MoveAsync(moveBlobRequest, If(cancellationToken = Nothing, CancellationToken.None, cancellationToken))
            Catch ex As Exception
                ' The error is logged instead of rethrown, so after a failed move the blob keeps
                ' its original name.
                logger.LogError(ex, "Error occurred renaming {source} to {newFileName}", source, newFileName)
            End Try
        Else
            Try
                Dim deleteBlobRequest As DeleteBlobRequest = New DeleteBlobRequest(source)
                Await blobService.DeleteAsync(deleteBlobRequest, If(cancellationToken = Nothing, CancellationToken.None, cancellationToken))
            Catch ex As Exception
                logger.LogError(ex, "Error occurred deleting {source}", source)
            End Try
        End If

    End Function

End Class
