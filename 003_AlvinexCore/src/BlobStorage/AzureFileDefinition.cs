namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Names one blob: its container and path, with the file name and content type it is saved and
/// handed on under, and the page count once a PDF has been counted.
/// </summary>
public class AzureFileDefinition
{
    public AzureFileDefinition(string container, string blob, string? fileName = null, string? contentType = null)
    {
        Container = container;
        Blob = blob;
        // Without a file name the last segment of the blob path is used.
        FileName = fileName ?? Path.GetFileName(blob);
        ContentType = contentType;
    }

    public string Container { get; set; }
    public string Blob { get; set; }
    public string? FileName { get; set; }
    public string? ContentType { get; set; }
    public int PageCount { get; set; }

    /// <summary>
    /// A definition in the same container and folder whose blob name carries the postfix before
    /// its extension, so "t/1-a.pdf" with "_alt" gives "t/1-a_alt.pdf".
    /// </summary>
    public AzureFileDefinition CloneDefinitionWithPostfix(string postfix)
    {
        var folder = Path.GetDirectoryName(Blob) ?? string.Empty;
        var name = Path.GetFileNameWithoutExtension(Blob) + postfix + Path.GetExtension(Blob);
        var blob = string.IsNullOrEmpty(folder) ? name : $"{folder.Replace('\\', '/')}/{name}";
        return new AzureFileDefinition(Container, blob, FileName, ContentType) { PageCount = PageCount };
    }

    public override string ToString() => $"{Container}/{Blob}";
}
