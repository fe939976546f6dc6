/*
 * Wraps one Azure BlobServiceClient to copy, move, list, check, upload, delete and download blobs
 * by container and blob name. Each method builds fresh container and blob clients from that
 * injected client, and the class keeps no other state between calls. Every upload goes through
 * GetBlobUploadOptions, so an explicit existence check and a service-side condition both guard
 * against overwriting. Object and multi-file saves hand off to the text and file SaveAsync
 * overloads. String and object downloads read the stream returned by DownloadAsync.
 */
using System.Runtime.CompilerServices;
using Azure;
using Azure.Storage.Blobs;
using Azure.Storage.Blobs.Models;
using Alvinex.Core.BlobStorage.Exceptions;
using Newtonsoft.Json;

namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Represents a service to manage blobs
/// </summary>
public class BlobService : IBlobService
{
    /// <summary>
    /// The only source of container and blob clients; nothing else is cached between calls.
    /// </summary>
    private readonly BlobServiceClient _blobServiceClient;
    
    /// <summary>
    /// Initializes a new instance of the <see cref="BlobService"/> class
    /// </summary>
    /// <param name="blobServiceClient">The blob service client</param>
    public BlobService(BlobServiceClient blobServiceClient)
    {
        _blobServiceClient = blobServiceClient;
    }
    
    /// <inheritdoc />
    public async Task<string> CopyAsync(CopyBlobRequest request, CancellationToken cancellationToken)
    {
        var sourceBlobContainer = _blobServiceClient.GetBlobContainerClient(request.SourceContainer);
        var sourceBlobClient = sourceBlobContainer.GetBlobClient(request.SourceBlob);

        var targetBlobContainer = sourceBlobContainer;
        
        // C# string inequality is ordinal and case-sensitive, so the source client is reused only
        // when the two names match exactly.
        if (request.SourceContainer != request.TargetContainer)
        {
            targetBlobContainer = _blobServiceClient.GetBlobContainerClient(request.TargetContainer);
        }

        var targetBlobClient = targetBlobContainer.GetBlobClient(request.TargetBlob);
        
        // This starts a server-side copy and returns once the service has accepted it, so the
        // returned URI may name a blob whose copy is still pending.
        await targetBlobClient.StartCopyFromUriAsync(sourceBlobClient.Uri);

        return targetBlobClient.Uri.AbsoluteUri;
    }
    
    /// <inheritdoc />
    public async Task<string> MoveAsync(MoveBlobRequest request, CancellationToken cancellationToken)
    {
        var sourceBlobContainer = _blobServiceClient.GetBlobContainerClient(request.SourceContainer);
        var sourceBlobClient = sourceBlobContainer.GetBlobClient(request.SourceBlob);

        var targetBlobContainer = sourceBlobContainer;
        
        if (request.SourceContainer != request.TargetContainer)
        {
            targetBlobContainer = _blobServiceClient.GetBlobContainerClient(request.TargetContainer);
        }

        var targetBlobClient = targetBlobContainer.GetBlobClient(request.TargetBlob);
        await targetBlobClient.StartCopyFromUriAsync(sourceBlobClient.Uri, cancellationToken: cancellationToken);
        // DeleteIfExistsAsync returns false instead of throwing when the source is already gone,
        // and IncludeSnapshots removes the blob's snapshots with it.
        await sourceBlobClient.DeleteIfExistsAsync(DeleteSnapshotsOption.IncludeSnapshots, cancellationToken: cancellationToken);

        return targetBlobClient.Uri.AbsoluteUri;
    }
    
    /// <inheritdoc />
    public async Task<int> CopyAsync(CopyAllBlobsInPathRequest request, CancellationToken cancellationToken)
    {
        var copied = 0;
        var sourceBlobContainer = _blobServiceClient.GetBlobContainerClient(request.SourceContainer);

        var targetBlobContainer = sourceBlobContainer;
        
        if (request.SourceContainer != request.TargetContainer)
        {
            targetBlobContainer = _blobServiceClient.GetBlobContainerClient(request.TargetContainer);
        }
        
        // With the prefix set to SourceFolderPath, this flat listing returns every blob whose name
        // starts with that prefix, including blobs in nested virtual folders.
        await foreach (var blobItem in sourceBlobContainer.GetBlobsAsync(BlobTraits.None, BlobStates.None, request.SourceFolderPath, cancellationToken))
        {
            var sourceBlobClient = sourceBlobContainer.GetBlobClient(blobItem.Name);
            // Only the leading source path is swapped for the target path.
            var targetBlobName = request.TargetFolderPath + sourceBlobClient.Name.Substring(request.SourceFolderPath.Length);
            var targetBlobClient = targetBlobContainer.GetBlobClient(targetBlobName);
            // Each copy is awaited to completion before it is counted.
            var copyOperation = await targetBlobClient.StartCopyFromUriAsync(sourceBlobClient.Uri);
            await copyOperation.WaitForCompletionAsync(cancellationToken);
            copied++;
        }

        return copied;
    }
    
    /// <inheritdoc />
    public async IAsyncEnumerable<string> GetListAsync(string container, [EnumeratorCancellation] CancellationToken cancellationToken)
    {
        var sourceBlobContainer = _blobServiceClient.GetBlobContainerClient(container);
        // Names are yielded lazily as the listing pages arrive, so nothing is fetched until the
        // caller enumerates.
        await foreach (var blobItem in sourceBlobContainer.GetBlobsAsync(cancellationToken: cancellationToken))
        {
            yield return blobItem.Name;
        }
    }

    /// <inheritdoc />
    public async Task<bool> ExistsAsync(GetBlobRequest request, CancellationToken cancellationToken)
    {
        var container = _blobServiceClient.GetBlobContainerClient(request.Container);
        var blobClient = container.GetBlobClient(request.Blob);

        if (blobClient is null)
            return false;

        // The Response<bool> converts implicitly to the bool that the service returned.
        var response = await blobClient.ExistsAsync(cancellationToken);

        return response;
    }
    
    /// <inheritdoc />
    public async Task<string> SaveAsync(SaveBlobRequest request, CancellationToken cancellationToken)
    {
        var path = string.Empty;
        
        // A path of "docs" becomes the prefix "docs/". A null or empty path puts the blob at the
        // container root.
        if (!string.IsNullOrEmpty(request.Path))
        {
            path = request.Path + "/";
        }
        
        var containerClient = _blobServiceClient.GetBlobContainerClient(request.Container);
        
        // The GUID in "N" format is 32 hex digits, and the file's extension is kept. So with path
        // "docs", the file "report.pdf" becomes "docs/<32 hex>.pdf". Without HasDefaultName, the
        // file name is used unchanged.
        var blobName = request.HasDefaultName ? $"{path}{System.Guid.NewGuid():N}{System.IO.Path.GetExtension(request.Blob.FileName)}" : $"{path}{request.Blob.FileName}";
        var blobClient = containerClient.GetBlobClient(blobName);
        
        // This check raises BlobAlreadyExistsException early. The IfNoneMatch condition added by
        // GetBlobUploadOptions also makes the service reject the upload if a blob appears between
        // this check and the upload.
        if (await blobClient.ExistsAsync(cancellationToken) && request.OverwriteIfExisting == false)
            throw new BlobAlreadyExistsException(blobName);

        await blobClient.UploadAsync(request.Blob.OpenReadStream(), GetBlobUploadOptions(request.OverwriteIfExisting, request.ContentType), cancellationToken);

        return blobClient.Uri.AbsoluteUri;
    }

    /// <inheritdoc />
    public async Task<string> SaveAsync(SaveTextBlobRequest request, CancellationToken cancellationToken)
    {
        var containerClient = _blobServiceClient.GetBlobContainerClient(request.Container);
        // Here Path is the complete blob name, not a folder prefix that a file name is appended
        // to.
        var blobName = request.Path;

        var blobClient = containerClient.GetBlobClient(blobName);

        if (await blobClient.ExistsAsync(cancellationToken) && request.OverwriteIfExisting == false)
            throw new BlobAlreadyExistsException(blobName);

        // The text is stored as UTF-8, which is what the downloads read.
        var dataBytes = System.Text.Encoding.UTF8.GetBytes(request.Data);
        // The buffer is disposed when the method ends, after the upload has finished.
        await using var stream = new MemoryStream(dataBytes);

        await blobClient.UploadAsync(stream, GetBlobUploadOptions(request.OverwriteIfExisting, request.ContentType), cancellationToken);

        return blobClient.Uri.AbsoluteUri;
    }

    /// <inheritdoc />
    public async Task<string> SaveAsync(SaveBlobStreamRequest request, CancellationToken cancellationToken)
    {
        var containerClient = _blobServiceClient.GetBlobContainerClient(request.Container);
        var blobName = request.Path;

        var blobClient = containerClient.GetBlobClient(blobName);

        if (await blobClient.ExistsAsync(cancellationToken) && request.OverwriteIfExisting == false)
            throw new BlobAlreadyExistsException(blobName);

        // The caller's stream is not disposed here, so the caller keeps ownership of it.
        await blobClient.UploadAsync(request.Stream, GetBlobUploadOptions(request.OverwriteIfExisting, request.ContentType), cancellationToken);

        return blobClient.Uri.AbsoluteUri;
    }

    /// <inheritdoc />
    public async IAsyncEnumerable<string> SaveAsync(SaveManyBlobRequest saveBlobRequests, [EnumeratorCancellation] CancellationToken cancellationToken)
    {
        // Files are uploaded one at a time in list order, and each URI is yielded as soon as its
        // upload finishes. If one upload throws, enumeration stops after the URIs already yielded.
        foreach (var file in saveBlobRequests.Blobs)
        {
            yield return await SaveAsync(new SaveBlobRequest(file, true, saveBlobRequests.Container, saveBlobRequests.Path, file.ContentType), cancellationToken);
        }
    }
    
    /// <inheritdoc />
    public async Task<string> SaveObjectAsync<T>(SaveObjectBlobRequest<T> request, CancellationToken cancellationToken)
    {
        // Newtonsoft's default settings are used. The JSON is stored through the text overload, so
        // it is UTF-8 with content type application/json.
        var jsonString = JsonConvert.SerializeObject(request.Data);
        
        return await SaveAsync(new SaveTextBlobRequest(jsonString, request.Container, request.Path, "application/json"), cancellationToken);
    }

    /// <inheritdoc />
    public async Task<bool> DeleteAsync(DeleteBlobRequest request, CancellationToken cancellationToken)
    {
        // Returns true only when a blob was actually deleted, and false when no blob existed under
        // that name.
        return (await _blobServiceClient.GetBlobContainerClient(request.Container)
            .DeleteBlobIfExistsAsync(request.Blob, DeleteSnapshotsOption.IncludeSnapshots, cancellationToken: cancellationToken)).Value;
    }

    /// <inheritdoc />
    public async Task<DownloadBlobResponse> DownloadAsync(DownloadBlobRequest downloadBlobRequest)
    {
        var containerClient = _blobServiceClient.GetBlobContainerClient(downloadBlobRequest.Container);
        var blobClient = containerClient.GetBlobClient(downloadBlobRequest.Blob);

        // A missing blob yields a response with Exists false and no content, instead of an
        // exception.
        if (!await blobClient.ExistsAsync())
        {
            return new DownloadBlobResponse(false);
        }

        var contentLength = 0L;
        // The length stays 0 unless FetchContentLength is set, which costs an extra properties
        // request.
        if (downloadBlobRequest.FetchContentLength)
        {
            var properties = await blobClient.GetPropertiesAsync();
            contentLength = properties.Value.ContentLength;
        }

        // Content is the open download stream, handed to the response object. The string and
        // object downloads below dispose that response through using.
        var streamingResult = await blobClient.DownloadAsync();

        return new DownloadBlobResponse (
            true, 
            blobClient.Name, 
            streamingResult.Value.Content, 
            streamingResult.Value.ContentType, 
            contentLength);
    }

    /// <inheritdoc />
    public async Task<long> GetContentLengthAsync(GetBlobRequest blobRequest , CancellationToken cancellationToken)
    {
        
        var containerClient = _blobServiceClient.GetBlobContainerClient(blobRequest.Container);
        var blobClient = containerClient.GetBlobClient(blobRequest.Blob);

        // The result is 0 both for a missing blob and for an empty one.
        if (!await blobClient.ExistsAsync())
        {
            return 0;
        }

        var properties = await blobClient.GetPropertiesAsync(cancellationToken: cancellationToken);
        var contentLength = properties.Value.ContentLength;

        return contentLength;
    }

    /// <inheritdoc />
    public async Task<string?> DownloadStringAsync(DownloadBlobRequest downloadBlobRequest)
    {
        string? retVal = null;
        using var downloadedBlob = await DownloadAsync(downloadBlobRequest);
        // The result is null when the blob does not exist. StreamReader detects a byte-order mark
        // and otherwise reads the bytes as UTF-8.
        if (downloadedBlob.Exists && downloadedBlob.Content is not null)
        {
            using var  sr = new StreamReader(downloadedBlob.Content);
            retVal = sr.ReadToEnd();
        }

        return retVal;
    }

    /// <inheritdoc />
    public async Task<T?> DownloadObjectAsync<T>(DownloadBlobRequest downloadBlobRequest)
    {
        // The result is default(T) when the blob is missing, and also when the stored JSON is the
        // literal null.
        var retVal = default(T);
        using var downloadedBlob = await DownloadAsync(downloadBlobRequest);
        if (downloadedBlob.Exists && downloadedBlob.Content is not null)
        {
            using var  sr = new StreamReader(downloadedBlob.Content);
            var jsonString = sr.ReadToEnd();

            retVal = JsonConvert.DeserializeObject<T?>(jsonString);
        }
        
        return retVal;
    }
    
    /// <inheritdoc />
    public async Task<int> DeleteAsync(DeleteAllBlobsInPathRequest request, CancellationToken cancellationToken)
    {
        var deleted = 0;

        var blobContainer = _blobServiceClient.GetBlobContainerClient(request.Container);
        
        // The same prefix listing as the path copy, over the whole nested tree. A blob removed by
        // someone else between listing and deletion returns false and is not counted.
        await foreach (var blobItem in blobContainer.GetBlobsAsync(BlobTraits.None, BlobStates.None, request.FolderPath, cancellationToken))
        {
            var blobClient = blobContainer.GetBlobClient(blobItem.Name);
            var result = await blobClient.DeleteIfExistsAsync(DeleteSnapshotsOption.IncludeSnapshots, cancellationToken: cancellationToken);
            if (result)
            {
                deleted += 1;
            }
        }
        
        return deleted;
    }

    /// <summary>
    /// Blobs are kept in Azure Blob Storage, never on local disk.
    /// </summary>
    public string? GetLocalFileStorageDirectoryPath() => null;

    #region Private Methods
    
    /// <summary>
    /// When overwrite is off, IfNoneMatch "*" makes the service fail the upload if any blob already
    /// exists at the name. When it is on, no condition is set and an existing blob is replaced. A
    /// null or empty content type sends no headers, leaving the service's default type.
    /// </summary>
    private BlobUploadOptions GetBlobUploadOptions(bool overwriteIfExisting, string? contentType)
    {
        var conditions = overwriteIfExisting == false ? new BlobRequestConditions { IfNoneMatch = new ETag("*") } : null;
        var headers = !string.IsNullOrEmpty(contentType) ? new BlobHttpHeaders { ContentType = contentType } : null;

        return new BlobUploadOptions { Conditions = conditions, HttpHeaders = headers };
    }
    
    #endregion
}
