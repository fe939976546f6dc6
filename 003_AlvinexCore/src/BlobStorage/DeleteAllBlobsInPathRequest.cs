/*
 * Names a container and a name prefix whose matching blobs are all deleted and counted.
 */
namespace Alvinex.Core.BlobStorage;

public class DeleteAllBlobsInPathRequest
{
    public DeleteAllBlobsInPathRequest(string container, string folderPath)
    {
        Container = container;
        FolderPath = folderPath;
    }

    public string Container { get; }
    public string FolderPath { get; }
}
