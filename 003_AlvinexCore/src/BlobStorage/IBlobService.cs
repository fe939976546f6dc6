/*
 * Declares storage operations over named containers. It lists blob names as an async stream,
 * checks existence and content length, and copies or moves blobs. It saves from bytes, a stream,
 * text or a typed object, deletes, and downloads to a response, a string or an object. Each
 * operation takes a request object; the overloads covering a whole path return an int count, while
 * single-blob calls return a string or bool.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Alvinex.Core.BlobStorage;
public interface IBlobService
{
    /// <summary>
    /// Yields names one at a time, so a caller can stop early with await foreach or with the token.
    /// </summary>
    IAsyncEnumerable<string> GetListAsync(string container, System.Threading.CancellationToken cancellationToken = default);
    Task<bool> ExistsAsync(GetBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<long> GetContentLengthAsync(GetBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<string> CopyAsync(CopyBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    /// <summary>
    /// Overload for every blob under a path; it returns an int, unlike the single copy's string.
    /// </summary>
    Task<int> CopyAsync(CopyAllBlobsInPathRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<string> MoveAsync(MoveBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<string> SaveAsync(SaveBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<string> SaveAsync(SaveBlobStreamRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<string> SaveAsync(SaveTextBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    /// <summary>
    /// Generic over the type T that the request carries.
    /// </summary>
    Task<string> SaveObjectAsync<T>(SaveObjectBlobRequest<T> request, System.Threading.CancellationToken cancellationToken = default);
    Task<bool> DeleteAsync(DeleteBlobRequest request, System.Threading.CancellationToken cancellationToken = default);
    /// <summary>
    /// Path-wide delete returns an int, where the single delete returns a bool.
    /// </summary>
    Task<int> DeleteAsync(DeleteAllBlobsInPathRequest request, System.Threading.CancellationToken cancellationToken = default);
    Task<DownloadBlobResponse> DownloadAsync(DownloadBlobRequest downloadBlobRequest);
    Task<string> DownloadStringAsync(DownloadBlobRequest downloadBlobRequest);
    Task<T> DownloadObjectAsync<T>(DownloadBlobRequest downloadBlobRequest);

    /// <summary>
    /// The local folder files are kept in when storage is on disk; null for blob storage.
    /// </summary>
    string? GetLocalFileStorageDirectoryPath();
}
