namespace Alvinex.Core.BlobStorage;

public class DownloadBlobRequest : GetBlobRequest
{
    public DownloadBlobRequest(string container, string blob) : base(container, blob) { }

    public DownloadBlobRequest(AzureFileDefinition file) : base(file) { }

    /// <summary>
    /// When set, the download reads the blob's properties first so the response carries its length.
    /// </summary>
    public bool FetchContentLength { get; set; }
}
