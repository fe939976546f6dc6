/*
 * Several uploaded files for one container and path; the file service saves each under a new GUID
 * name and yields its URI.
 */
using Microsoft.AspNetCore.Http;

namespace Alvinex.Core.BlobStorage;

public class SaveManyBlobRequest
{
    public SaveManyBlobRequest(IEnumerable<IFormFile> blobs, string container, string? path = null)
    {
        Blobs = blobs;
        Container = container;
        Path = path;
    }

    public IEnumerable<IFormFile> Blobs { get; }
    public string Container { get; }
    public string? Path { get; }
}
