' PDF writer that buffers output in memory and uploads it to blob storage only when
' PersistAndClose is called; ordinary Close calls are ignored so the buffer survives.
Imports Alvinex.Core.BlobStorage
Imports iText.IO.Source
Imports iText.Kernel.Pdf

Public Class AzurePdfWriter
    Inherits PdfWriter

    Private ReadOnly _blobService As IBlobService
    Private ReadOnly _azureFileDefinition As SaveBlobStreamRequest
    Private _memoryStream As IO.MemoryStream

    Sub New(stream As IO.MemoryStream, blobService As IBlobService, azureFileDefinition As SaveBlobStreamRequest)
        MyBase.New(stream)
        ' Stops the base writer from closing the memory stream, so it can still be rewound and
        ' uploaded.
        SetCloseStream(False)
        _memoryStream = stream
        _blobService = blobService
        _azureFileDefinition = azureFileDefinition
    End Sub

    Public Overrides Sub Close()
        'NOOP
    End Sub

    Private Sub CloseWriter()
        MyBase.Close()
    End Sub

    Public Async Function PersistAndClose() As System.Threading.Tasks.Task
        Me.CloseWriter()
        ' Rewinds after the base close has flushed all output, so the upload starts at byte zero.
        _memoryStream.Position = 0
        _azureFileDefinition.Stream = _memoryStream
        Await _blobService.SaveAsync(_azureFileDefinition, System.Threading.CancellationToken.None)
    End Function
End Class
