/*
 * Names one blob to delete; the file service returns false when it is absent.
 */
namespace Alvinex.Core.BlobStorage;

public class DeleteBlobRequest : GetBlobRequest
{
    public DeleteBlobRequest(string container, string blob) : base(container, blob) { }

    public DeleteBlobRequest(AzureFileDefinition file) : base(file) { }
}
