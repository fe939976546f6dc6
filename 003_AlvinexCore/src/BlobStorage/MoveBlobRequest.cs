/*
 * A copy request the file service carries out as a move, so the source file is gone afterwards and
 * an existing target is replaced.
 */
namespace Alvinex.Core.BlobStorage;

public class MoveBlobRequest : CopyBlobRequest
{
    public MoveBlobRequest(string sourceContainer, string sourceBlob, string targetContainer, string targetBlob)
        : base(sourceContainer, sourceBlob, targetContainer, targetBlob) { }

    public MoveBlobRequest(string container, string sourceBlob, string targetBlob)
        : base(container, sourceBlob, targetBlob) { }

    public MoveBlobRequest(AzureFileDefinition source, AzureFileDefinition target) : base(source, target) { }
}
