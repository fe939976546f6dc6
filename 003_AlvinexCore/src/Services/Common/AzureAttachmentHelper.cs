using Alvinex.Core.BlobStorage;

namespace Alvinex.Core.Services.Common;

/// <summary>
/// One attachment in blob storage: the file and its meta.json under "{attachmentGuid}/" in the
/// source's container ("uploads", "sending" or "working"). A copy for a mailing goes to
/// "working" under "{sendMailTransactionId}/{newGuid}/", so clearing the transaction's working
/// folder removes it.
/// </summary>
public class AzureAttachmentHelper
{
    private const string MetaFileName = "meta.json";

    private readonly IBlobService _blobService;
    private readonly AttachmentHelperFileSource _storage;
    private readonly string _fileStorageDirectoryPath;
    private readonly Guid _attachmentGuid;
    private readonly CancellationToken _cancellationToken;
    private readonly string _folder;

    /// <summary>
    /// fileStorageDirectoryPath is the local storage root of the earlier disk-based helper; blob
    /// storage does not use it and callers pass "NA".
    /// </summary>
    public AzureAttachmentHelper(IBlobService blobService, AttachmentHelperFileSource storage, string fileStorageDirectoryPath, Guid attachmentGuid, CancellationToken cancellationToken)
        : this(blobService, storage, fileStorageDirectoryPath, attachmentGuid, cancellationToken, attachmentGuid.ToString())
    {
    }

    private AzureAttachmentHelper(IBlobService blobService, AttachmentHelperFileSource storage, string fileStorageDirectoryPath, Guid attachmentGuid, CancellationToken cancellationToken, string folder)
    {
        _blobService = blobService;
        _storage = storage;
        _fileStorageDirectoryPath = fileStorageDirectoryPath;
        _attachmentGuid = attachmentGuid;
        _cancellationToken = cancellationToken;
        _folder = folder;
    }

    private string Container => _storage switch
    {
        AttachmentHelperFileSource.Sending => "sending",
        AttachmentHelperFileSource.Working => "working",
        _ => "uploads"
    };

    /// <summary>
    /// Null when the attachment has no meta.json.
    /// </summary>
    public async Task<AttachmentMeta?> GetAttachmentMeta()
    {
        return await _blobService.DownloadObjectAsync<AttachmentMeta>(new DownloadBlobRequest(Container, $"{_folder}/{MetaFileName}"));
    }

    /// <summary>
    /// Null when there is no meta.
    /// </summary>
    public AzureFileDefinition? GetAttachmentFilePath(AttachmentMeta? meta)
    {
        if (meta == null)
        {
            return null;
        }

        return new AzureFileDefinition(Container, $"{_folder}/{meta.FileName}", meta.FileName, meta.ContentType);
    }

    /// <summary>
    /// Copies the file and its meta to the given source under a new GUID and returns the helper
    /// for the copy.
    /// </summary>
    public async Task<AzureAttachmentHelper> CopyTo(AttachmentHelperFileSource storage, Guid? sendMailTransactionId = null)
    {
        var guid = Guid.NewGuid();
        var folder = sendMailTransactionId == null ? guid.ToString() : $"{sendMailTransactionId}/{guid}";
        var copy = new AzureAttachmentHelper(_blobService, storage, _fileStorageDirectoryPath, guid, _cancellationToken, folder);

        var meta = await GetAttachmentMeta();
        if (meta != null)
        {
            await _blobService.CopyAsync(new CopyBlobRequest(Container, $"{_folder}/{MetaFileName}", copy.Container, $"{folder}/{MetaFileName}"), _cancellationToken);
            await _blobService.CopyAsync(new CopyBlobRequest(GetAttachmentFilePath(meta)!, copy.GetAttachmentFilePath(meta)!), _cancellationToken);
        }

        return copy;
    }
}
