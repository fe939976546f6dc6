/*
 * Moves documents between the remote API and blob storage. It posts notes (optionally with a file
 * taken from blob storage), lists documents, and downloads a single document or a zipped batch
 * into a working folder of a container. Every write goes through StreamToAzureFileDefinition,
 * which picks a content type from the file name and refuses names that could land outside
 * workingDir. The note and download methods catch all exceptions, log them, and report failure
 * through the returned result instead of throwing. IsSuccess is set only after the send or save
 * completes.
 */
using Alvinex.Core.BlobStorage;
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.ManageAmerica;
using Microsoft.AspNetCore.StaticFiles;
using Microsoft.Extensions.Logging;
using System.Globalization;
using System.IO.Compression;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccDocumentService : DccServiceBase
    {
        private readonly ILogger<DccDocumentService> _logger;
        private readonly IManageAmericaApiClientFactory _manageAmericaApiClientFactory;
        private readonly IDccServiceBuilder _dccServiceBuilder;

        public DccDocumentService(ILogger<DccDocumentService> logger, IManageAmericaApiClientFactory manageAmericaApiClientFactory, IDccServiceBuilder dccServiceBuilder) : base(manageAmericaApiClientFactory)
        {
            _logger = logger;
            _manageAmericaApiClientFactory = manageAmericaApiClientFactory;
            _dccServiceBuilder = dccServiceBuilder;
        }

        public async Task<CorePFResult> AddNote(int documentId, string note, CancellationToken cancellationToken = default)
        {
            var retVal = new CorePFResult();
            // This starts empty so the catch block can append the server's response text when one
            // was read, and nothing extra otherwise.
            var errorMessage = string.Empty;
            try
            {
                var request = await BuildRequest("/api/v1/Document/notes", HttpMethod.Post);
                request.AddRouteSegment(documentId);
                request.WithFormField("Notes", note);
           
                var response = await request.SendAsync(null, HttpCompletionOption.ResponseContentRead, cancellationToken);

                // The body is read before EnsureSuccessStatusCode throws, because after the throw
                // only the status reaches the catch. The text read here is appended to the message
                // and logged.
                if (!response.IsSuccessStatusCode)
                {
                    errorMessage = await response.Content.ReadAsStringAsync(cancellationToken);
                }

                response.EnsureSuccessStatusCode();
                retVal.IsSuccess = true;
            }
            catch (Exception ex)
            {
                // The result comes back with IsSuccess left unset, so callers check the result
                // rather than catching an exception.
                retVal.Message = ex.Message + "; Caused by: " + (errorMessage ?? string.Empty);
                _logger.LogError(ex,
                    "Exception occurred attaching note to document Id {documentId} caused by {errorMessage}",
                    documentId, errorMessage);
            }

            return retVal;
        }

        public async Task<CorePFResult> AddNote(IBlobService blobService, 
            AzureFileDefinition file, 
            int documentId, 
            string note, 
            CancellationToken cancellationToken = default)
        {
            var retVal = new CorePFResult();
            var errorMessage = string.Empty;
            try
            {
                var request = await BuildRequest("/api/v1/Document/notes", HttpMethod.Post);
                request.AddRouteSegment(documentId);
                request.WithFormField("notes", note);

                var blobResponse = await blobService.DownloadAsync(new DownloadBlobRequest(file));
                // A missing blob, or a blob with no content, is not treated as an exception: the
                // message is set and no request is sent.
                if (blobResponse.Exists && blobResponse.Content != null)
                {
                    // The blob is buffered in memory and disposed only when this block ends, after
                    // the send, because the request reads the stream while sending.
                    await using var memoryStream = new MemoryStream();
                    await blobResponse.Content.CopyToAsync(memoryStream, cancellationToken);
                    // Rewinds after the copy; without this the upload would start reading at the
                    // end of the stream and send an empty file.
                    memoryStream.Position = 0;
                    
                    // Only the file part of the blob name is sent, so any folder prefix in storage
                    // is dropped from the uploaded name.
                    request.WithFile("file", memoryStream, Path.GetFileName(blobResponse.Name),
                        blobResponse.ContentType);

                    // Headers-only completion returns once the status arrives; the body is read
                    // below only on failure.
                    var response = await request.SendAsync(null, HttpCompletionOption.ResponseHeadersRead, cancellationToken);

                    if (!response.IsSuccessStatusCode)
                    {
                        errorMessage = await response.Content.ReadAsStringAsync(cancellationToken);
                    }

                    response.EnsureSuccessStatusCode();
                    retVal.IsSuccess = true;
                }
                else
                {
                    retVal.Message = "Could not find letter for attachment.";
                }
            }
            catch (Exception ex)
            {
                retVal.Message = ex.Message + "; Caused by: " + (errorMessage ?? string.Empty);
                _logger.LogError(ex,
                    "Exception occurred attaching note to document Id {documentId} caused by {errorMessage}",
                    documentId, errorMessage);
            }

            return retVal;
        }

        public async Task<IList<DccDocument>> GetDocuments(DateTime? sinceDate, string? ofUser, CancellationToken cancellationToken = default)
        {
            var builder = await BuildRequest("/api/v1/Document");
            if (sinceDate.HasValue)
            {
                string formatedDate = sinceDate.Value.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture);
                builder.AddParameter("sinceDate", formatedDate);
            }

            if (ofUser != null && !string.IsNullOrEmpty(ofUser))
            {
                builder.AddParameter("ofUser", ofUser);
            }

            var result = await builder.SendAsync<List<DccDocument>>(null, cancellationToken);
            // A null result becomes an empty list.
            var retVal = result ?? new List<DccDocument>();
            return retVal;
        }

        public async Task<CorePFResult<MailFuzeResult>> GetDocument(IBlobService blobService,
            string targetContainer,
            string workingDir,
            string companyId,
            int batchId,
            int documentId,
            CancellationToken cancellationToken = default)
        {
            var retVal = new CorePFResult<MailFuzeResult>();
            var mfStatus = MailFuzeResult.ProcessStatus.DownloadFile;
            try
            {
                var request = await BuildRequest($"/api/v1/Document/{batchId}/{documentId}");

                StreamInfo streamItems = await request.SendAsyncForStream(null, cancellationToken);

                // When the response gives no file name, one is built from the ids: company c1,
                // batch 12 and document 345 give c1-12-345.pdf.
                var fileName = streamItems.FileName ?? $"{companyId}-{batchId}-{documentId}.pdf";
                if (streamItems.ContentStream != null)
                {
                    // A name that fails the folder check throws here and lands in the catch below,
                    // so nothing is saved.
                    var azureBlob = StreamToAzureFileDefinition(targetContainer, workingDir, fileName);
                    var blobRequest = new SaveBlobStreamRequest(streamItems.ContentStream, azureBlob);
                    await blobService.SaveAsync(blobRequest, cancellationToken);
                    retVal.IsSuccess = true;
                    retVal.Value = new MailFuzeResult
                    {
                        IsSuccess = true,
                        Status = mfStatus,
                        Value = azureBlob
                    };
                }
                else
                {
                    // The outer result keeps IsSuccess unset, while the inner result carries the
                    // download-stage status and the message.
                    retVal.Value = new MailFuzeResult { Status = mfStatus,
                        Message = "Could not download stream for " + fileName };
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex,
                    "Exception occurred in GetDocument caused by {Message}",
                    ex.Message);
                retVal.Message = "Exception occurred in GetDocument caused by " + ex.Message;
            }

            return retVal;
        }

        public async Task<CorePFResult<IList<MailFuzeResult>>> GetAllDocumentsInBatch(IBlobService blobService, 
            string targetContainer,
            string workingDir,
            int batchId, 
            CancellationToken cancellationToken = default)
        {
            var retVal = new CorePFResult<IList<MailFuzeResult>>();
            try
            {
                var batchDocuments = new List<MailFuzeResult>();
                var request = await BuildRequest($"/api/v1/Document/{batchId}");

                StreamInfo streamItems = await request.SendAsyncForStream(null, cancellationToken);

                // When no stream arrives, nothing is saved and the result is returned with no
                // message.
                if (streamItems.ContentStream != null)
                {
                    // Disposing the archive at the end of this block also closes the zip stream.
                    using (Stream zipStream = streamItems.ContentStream)
                    using (var archive = new ZipArchive(zipStream, ZipArchiveMode.Read))
                    {
                        foreach (var entry in archive.Entries)
                        {
                            string entryName = entry.Name;
                            // Directory entries have an empty Name in ZipArchive and are skipped;
                            // only file entries are stored.
                            if (!string.IsNullOrEmpty(entryName))
                            {
                                // FullName keeps the entry's folder path, so a.pdf inside folder x
                                // is stored under workingDir/x/a.pdf.
                                string blobName = entry.FullName;
                                using (Stream entryStream = entry.Open())
                                {
                                    var azureBlob = StreamToAzureFileDefinition(targetContainer, workingDir, blobName);
                                    var blobRequest = new SaveBlobStreamRequest(entryStream, azureBlob);
                                    // Each entry is saved as soon as it is read. If a later entry
                                    // fails, earlier ones stay in storage, the catch runs, and
                                    // Value is not set.
                                    await blobService.SaveAsync(blobRequest, cancellationToken);
                                    batchDocuments.Add(new MailFuzeResult
                                    {
                                        IsSuccess = true,
                                        Status = MailFuzeResult.ProcessStatus.DownloadFile,
                                        Value = azureBlob
                                    });
                                }
                            }
                        }

                        retVal.IsSuccess = true;
                        retVal.Value = batchDocuments;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex,
                    "Exception occurred in GetAllDocumentsInBatch caused by {Message}",
                    ex.Message);
                retVal.Message = "Exception occurred in GetAllDocumentsInBatch caused by " + ex.Message;
            }

            return retVal;
        }

        /// <summary>
        /// Builds a definition for workingDir joined with blobName in targetContainer. The name
        /// check runs before Path.Combine because Combine drops workingDir when the second part is
        /// rooted.
        /// </summary>
        private AzureFileDefinition StreamToAzureFileDefinition(string targetContainer, string workingDir, string blobName)
        {
            const string CONTENT_TYPE_DEFAULT = "application/octet-stream";
            var contentTypeProvider = new FileExtensionContentTypeProvider();
            var contentType = CONTENT_TYPE_DEFAULT;
            // The content type comes from the extension, so report.pdf gives application/pdf.
            // Unknown extensions keep application/octet-stream.
            if (contentTypeProvider.TryGetContentType(blobName, out var foundType))
            {
                contentType = foundType;
            }

            if (!IsRelativeWithinFolder(blobName))
            {
                throw new InvalidDataException($"Document name '{blobName}' does not resolve inside the working directory.");
            }

            var filePath = Path.Combine(workingDir, blobName);
            return new AzureFileDefinition(targetContainer, filePath, blobName, contentType!);
        }

        private static bool IsRelativeWithinFolder(string name)
        {
            // Rejects empty names, rooted paths, names that start with a slash or backslash, and
            // any name containing a colon, which covers drive forms such as C:file.
            if (string.IsNullOrEmpty(name) || Path.IsPathRooted(name)
                || name.StartsWith('/') || name.StartsWith('\\') || name.Contains(':'))
            {
                return false;
            }

            // Splitting on both separators catches ..\x and ../x alike. Only whole .. segments
            // fail, so a/b..pdf passes while a/../b.pdf does not.
            return !name.Split('/', '\\').Any(segment => segment == "..");
        }
    }
}
