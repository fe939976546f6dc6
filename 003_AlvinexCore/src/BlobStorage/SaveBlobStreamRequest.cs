namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Saves a stream as the blob at Path. The stream may be given later (a PDF writer fills it
/// before saving), so it is settable.
/// </summary>
public class SaveBlobStreamRequest
{
    public SaveBlobStreamRequest(Stream? stream, string container, string path, string? contentType = null, bool overwriteIfExisting = false)
    {
        Stream = stream!;
        Container = container;
        Path = path;
        ContentType = contentType;
        OverwriteIfExisting = overwriteIfExisting;
    }

    public SaveBlobStreamRequest(Stream? stream, AzureFileDefinition file)
        : this(stream, file.Container, file.Blob, file.ContentType) { }

    public Stream Stream { get; set; }
    public string Container { get; }
    public string Path { get; }
    public string? ContentType { get; }
    public bool OverwriteIfExisting { get; set; }
}
