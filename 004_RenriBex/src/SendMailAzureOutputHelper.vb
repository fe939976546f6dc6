' Builds the blob storage location for a mail job's PDF, filing it under year, two-digit month and
' two-digit day folders inside the given container.
Imports System.Net.Mime
Imports Alvinex.Core.BlobStorage

Public Class SendMailAzureOutputHelper

    Public Shared Function AzureFileDefinition(container As String, sendMailID As Guid, createdOn As Date, jobId As Integer) As AzureFileDefinition
        ' The file name is the mail GUID, "#", then the job number, so job 12 ends in "#12.pdf".
        Dim name As String = sendMailID.ToString() + "#" + jobId.ToString() + ".pdf"
        Dim filepath As String = IO.Path.Combine(createdOn.Year.ToString(), createdOn.Month.ToString("00"), createdOn.Day.ToString("00"), name)
        Return New AzureFileDefinition(container, filepath) With {
            .FileName = name,
            .ContentType = MediaTypeNames.Application.Pdf
        }
    End Function

End Class
