using Microsoft.AspNetCore.Http;

namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Saves an uploaded file under Path in Container, either under its own file name or, with
/// hasDefaultName, under a new GUID name keeping its extension.
/// </summary>
public class SaveBlobRequest
{
    public SaveBlobRequest(IFormFile blob, bool hasDefaultName, string container, string? path = null, string? contentType = null, bool overwriteIfExisting = false)
    {
        Blob = blob;
        HasDefaultName = hasDefaultName;
        Container = container;
        Path = path;
        ContentType = contentType;
        OverwriteIfExisting = overwriteIfExisting;
    }

    public IFormFile Blob { get; }
    public bool HasDefaultName { get; }
    public string Container { get; }
    public string? Path { get; }
    public string? ContentType { get; }
    public bool OverwriteIfExisting { get; set; }
}
