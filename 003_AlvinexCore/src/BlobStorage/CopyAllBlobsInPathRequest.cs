/*
 * Holds the source and target container and folder path for a bulk copy; the file service copies
 * each blob whose name starts with the source path, swapping that prefix for the target path.
 */
namespace Alvinex.Core.BlobStorage;

public class CopyAllBlobsInPathRequest
{
    public CopyAllBlobsInPathRequest(string sourceContainer, string sourceFolderPath, string targetContainer, string targetFolderPath)
    {
        SourceContainer = sourceContainer;
        SourceFolderPath = sourceFolderPath;
        TargetContainer = targetContainer;
        TargetFolderPath = targetFolderPath;
    }

    public string SourceContainer { get; }
    public string SourceFolderPath { get; }
    public string TargetContainer { get; }
    public string TargetFolderPath { get; }
}
