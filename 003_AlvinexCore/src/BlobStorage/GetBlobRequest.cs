/*
 * Names one blob by container and path, the base of the delete and download requests.
 */
namespace Alvinex.Core.BlobStorage;

public class GetBlobRequest
{
    public GetBlobRequest(string container, string blob)
    {
        Container = container;
        Blob = blob;
    }

    public GetBlobRequest(AzureFileDefinition file) : this(file.Container, file.Blob) { }

    public string Container { get; }
    public string Blob { get; }
}
