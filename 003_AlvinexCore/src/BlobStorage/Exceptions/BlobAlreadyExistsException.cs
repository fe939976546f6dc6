namespace Alvinex.Core.BlobStorage.Exceptions;

/// <summary>
/// Thrown when a save would replace an existing blob and the request does not allow overwriting.
/// </summary>
public class BlobAlreadyExistsException : Exception
{
    public BlobAlreadyExistsException(string blobName) : base($"Blob '{blobName}' already exists.")
    {
        BlobName = blobName;
    }

    public string BlobName { get; }
}
