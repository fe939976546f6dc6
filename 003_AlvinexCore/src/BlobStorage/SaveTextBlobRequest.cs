/*
 * Text to save as the blob at Path; the file service writes it as UTF-8 and throws
 * BlobAlreadyExistsException when the blob exists and OverwriteIfExisting is false.
 */
namespace Alvinex.Core.BlobStorage;

public class SaveTextBlobRequest
{
    public SaveTextBlobRequest(string data, string container, string path, string? contentType = null, bool overwriteIfExisting = false)
    {
        Data = data;
        Container = container;
        Path = path;
        ContentType = contentType;
        OverwriteIfExisting = overwriteIfExisting;
    }

    public string Data { get; }
    public string Container { get; }
    public string Path { get; }
    public string? ContentType { get; }
    public bool OverwriteIfExisting { get; set; }
}
