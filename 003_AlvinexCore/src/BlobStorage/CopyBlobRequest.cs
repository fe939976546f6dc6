/*
 * Names a source and a target blob, each by container and path; the file service creates the
 * target's folder and replaces a target that already exists.
 */
namespace Alvinex.Core.BlobStorage;

public class CopyBlobRequest
{
    public CopyBlobRequest(string sourceContainer, string sourceBlob, string targetContainer, string targetBlob)
    {
        SourceContainer = sourceContainer;
        SourceBlob = sourceBlob;
        TargetContainer = targetContainer;
        TargetBlob = targetBlob;
    }

    /// <summary>
    /// A copy or move inside one container, from one blob path to another.
    /// </summary>
    public CopyBlobRequest(string container, string sourceBlob, string targetBlob)
        : this(container, sourceBlob, container, targetBlob) { }

    /// <summary>
    /// Only the container and blob of each definition are taken; file name, content type and page
    /// count are not carried into the request.
    /// </summary>
    public CopyBlobRequest(AzureFileDefinition source, AzureFileDefinition target)
        : this(source.Container, source.Blob, target.Container, target.Blob) { }

    public string SourceContainer { get; }
    public string SourceBlob { get; }
    public string TargetContainer { get; }
    public string TargetBlob { get; }
}
