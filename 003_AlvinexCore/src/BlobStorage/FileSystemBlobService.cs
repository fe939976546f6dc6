using System.Runtime.CompilerServices;
using Alvinex.Core.BlobStorage.Exceptions;
using Microsoft.AspNetCore.StaticFiles;
using Newtonsoft.Json;

namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Represents a service to manage blobs kept as files in a local directory: each container is a folder under the
/// root directory and each blob name a path under its container's folder (a rooted blob name stands for itself, as
/// <see cref="Path.Combine(string, string, string)"/> gives).
/// </summary>
public class FileSystemBlobService : IBlobService
{
    private static readonly FileExtensionContentTypeProvider ContentTypeProvider = new();

    private readonly string _rootDirectoryPath;

    /// <summary>
    /// Initializes a new instance of the <see cref="FileSystemBlobService"/> class
    /// </summary>
    /// <param name="rootDirectoryPath">The directory that holds the container folders</param>
    public FileSystemBlobService(string rootDirectoryPath)
    {
        _rootDirectoryPath = rootDirectoryPath;
    }

    /// <inheritdoc />
    public Task<string> CopyAsync(CopyBlobRequest request, CancellationToken cancellationToken)
    {
        var targetFilePath = GetFilePath(request.TargetContainer, request.TargetBlob);
        CreateDirectoryOf(targetFilePath);

        // Like a blob copy, the copy replaces a target that exists.
        File.Copy(GetFilePath(request.SourceContainer, request.SourceBlob), targetFilePath, true);

        return Task.FromResult(new Uri(targetFilePath).AbsoluteUri);
    }

    /// <inheritdoc />
    public Task<string> MoveAsync(MoveBlobRequest request, CancellationToken cancellationToken)
    {
        var targetFilePath = GetFilePath(request.TargetContainer, request.TargetBlob);
        CreateDirectoryOf(targetFilePath);

        File.Move(GetFilePath(request.SourceContainer, request.SourceBlob), targetFilePath, true);

        return Task.FromResult(new Uri(targetFilePath).AbsoluteUri);
    }

    /// <inheritdoc />
    public async Task<int> CopyAsync(CopyAllBlobsInPathRequest request, CancellationToken cancellationToken)
    {
        var copied = 0;

        // As with blob prefixes, the path is a plain string match on the names, so "docs" also matches "docs2/x".
        foreach (var blobName in GetBlobNames(request.SourceContainer, request.SourceFolderPath))
        {
            // Only the leading source path is swapped for the target path.
            var targetBlobName = request.TargetFolderPath + blobName.Substring(request.SourceFolderPath.Length);
            await CopyAsync(new CopyBlobRequest(request.SourceContainer, blobName, request.TargetContainer, targetBlobName), cancellationToken);
            copied++;
        }

        return copied;
    }

    /// <inheritdoc />
    public IAsyncEnumerable<string> GetListAsync(string container, CancellationToken cancellationToken)
    {
        return GetBlobNames(container, string.Empty).ToAsyncEnumerable();
    }

    /// <inheritdoc />
    public Task<bool> ExistsAsync(GetBlobRequest request, CancellationToken cancellationToken)
    {
        return Task.FromResult(File.Exists(GetFilePath(request.Container, request.Blob)));
    }

    /// <inheritdoc />
    public async Task<string> SaveAsync(SaveBlobRequest request, CancellationToken cancellationToken)
    {
        var path = string.Empty;

        if (!string.IsNullOrEmpty(request.Path))
        {
            path = request.Path + "/";
        }

        // The same names as in blob storage: a GUID in "N" format plus the original extension with a default name.
        var blobName = request.HasDefaultName ? $"{path}{Guid.NewGuid():N}{Path.GetExtension(request.Blob.FileName)}" : $"{path}{request.Blob.FileName}";

        await using var stream = request.Blob.OpenReadStream();

        return await SaveFileAsync(request.Container, blobName, stream, request.OverwriteIfExisting, cancellationToken);
    }

    /// <inheritdoc />
    public async Task<string> SaveAsync(SaveTextBlobRequest request, CancellationToken cancellationToken)
    {
        var dataBytes = System.Text.Encoding.UTF8.GetBytes(request.Data);
        await using var stream = new MemoryStream(dataBytes);

        return await SaveFileAsync(request.Container, request.Path, stream, request.OverwriteIfExisting, cancellationToken);
    }

    /// <inheritdoc />
    public Task<string> SaveAsync(SaveBlobStreamRequest request, CancellationToken cancellationToken)
    {
        return SaveFileAsync(request.Container, request.Path, request.Stream, request.OverwriteIfExisting, cancellationToken);
    }

    /// <inheritdoc />
    public async IAsyncEnumerable<string> SaveAsync(SaveManyBlobRequest saveBlobRequests, [EnumeratorCancellation] CancellationToken cancellationToken)
    {
        foreach (var file in saveBlobRequests.Blobs)
        {
            yield return await SaveAsync(new SaveBlobRequest(file, true, saveBlobRequests.Container, saveBlobRequests.Path, file.ContentType), cancellationToken);
        }
    }

    /// <inheritdoc />
    public async Task<string> SaveObjectAsync<T>(SaveObjectBlobRequest<T> request, CancellationToken cancellationToken)
    {
        var jsonString = JsonConvert.SerializeObject(request.Data);

        return await SaveAsync(new SaveTextBlobRequest(jsonString, request.Container, request.Path, "application/json"), cancellationToken);
    }

    /// <inheritdoc />
    public Task<bool> DeleteAsync(DeleteBlobRequest request, CancellationToken cancellationToken)
    {
        var filePath = GetFilePath(request.Container, request.Blob);

        if (!File.Exists(filePath))
        {
            return Task.FromResult(false);
        }

        File.Delete(filePath);

        return Task.FromResult(true);
    }

    /// <inheritdoc />
    public Task<DownloadBlobResponse> DownloadAsync(DownloadBlobRequest downloadBlobRequest)
    {
        var filePath = GetFilePath(downloadBlobRequest.Container, downloadBlobRequest.Blob);

        // A missing file returns a response with Exists false, as a missing blob does.
        if (!File.Exists(filePath))
        {
            return Task.FromResult(new DownloadBlobResponse(false));
        }

        // As in blob storage, the length stays 0 unless FetchContentLength is set.
        var contentLength = downloadBlobRequest.FetchContentLength ? new FileInfo(filePath).Length : 0L;

        // Files carry no content type, so it is taken from the extension.
        if (!ContentTypeProvider.TryGetContentType(filePath, out var contentType))
        {
            contentType = "application/octet-stream";
        }

        // The response owns the opened file stream and must be disposed.
        return Task.FromResult(new DownloadBlobResponse(
            true,
            downloadBlobRequest.Blob,
            File.OpenRead(filePath),
            contentType,
            contentLength));
    }

    /// <inheritdoc />
    public Task<long> GetContentLengthAsync(GetBlobRequest blobRequest, CancellationToken cancellationToken)
    {
        var filePath = GetFilePath(blobRequest.Container, blobRequest.Blob);

        // A missing file reports a length of 0, as a missing blob does.
        return Task.FromResult(File.Exists(filePath) ? new FileInfo(filePath).Length : 0L);
    }

    /// <inheritdoc />
    public async Task<string?> DownloadStringAsync(DownloadBlobRequest downloadBlobRequest)
    {
        string? retVal = null;
        using var downloadedBlob = await DownloadAsync(downloadBlobRequest);
        if (downloadedBlob.Exists && downloadedBlob.Content is not null)
        {
            using var sr = new StreamReader(downloadedBlob.Content);
            retVal = await sr.ReadToEndAsync();
        }

        return retVal;
    }

    /// <inheritdoc />
    public async Task<T?> DownloadObjectAsync<T>(DownloadBlobRequest downloadBlobRequest)
    {
        var retVal = default(T);
        var jsonString = await DownloadStringAsync(downloadBlobRequest);
        if (jsonString is not null)
        {
            retVal = JsonConvert.DeserializeObject<T?>(jsonString);
        }

        return retVal;
    }

    /// <inheritdoc />
    public async Task<int> DeleteAsync(DeleteAllBlobsInPathRequest request, CancellationToken cancellationToken)
    {
        var deleted = 0;

        foreach (var blobName in GetBlobNames(request.Container, request.FolderPath))
        {
            if (await DeleteAsync(new DeleteBlobRequest(request.Container, blobName), cancellationToken))
            {
                deleted += 1;
            }
        }

        return deleted;
    }

    /// <summary>
    /// The root directory the container folders are kept in.
    /// </summary>
    public string? GetLocalFileStorageDirectoryPath() => _rootDirectoryPath;

    #region Private Methods

    private string GetFilePath(string container, string blob) => Path.Combine(_rootDirectoryPath, container, blob);

    private static void CreateDirectoryOf(string filePath) => Directory.CreateDirectory(Path.GetDirectoryName(filePath)!);

    /// <summary>
    /// The names of the files in a container's folder, relative to it with "/" between folders, that start with the
    /// prefix; read in full first, so copies and deletes do not change the listing.
    /// </summary>
    private List<string> GetBlobNames(string container, string prefix)
    {
        var containerPath = Path.Combine(_rootDirectoryPath, container);

        return Directory.EnumerateFiles(containerPath, "*", SearchOption.AllDirectories)
            .Select(filePath => Path.GetRelativePath(containerPath, filePath).Replace(Path.DirectorySeparatorChar, '/'))
            .Where(blobName => blobName.StartsWith(prefix, StringComparison.Ordinal))
            .ToList();
    }

    private async Task<string> SaveFileAsync(string container, string blobName, Stream content, bool overwriteIfExisting, CancellationToken cancellationToken)
    {
        var filePath = GetFilePath(container, blobName);

        if (File.Exists(filePath) && overwriteIfExisting == false)
            throw new BlobAlreadyExistsException(blobName);

        CreateDirectoryOf(filePath);

        // With overwrite off the file is created only if it is still new, as the blob upload condition does.
        await using (var fileStream = new FileStream(filePath, overwriteIfExisting ? FileMode.Create : FileMode.CreateNew))
        {
            await content.CopyToAsync(fileStream, cancellationToken);
        }

        return new Uri(filePath).AbsoluteUri;
    }

    #endregion
}
