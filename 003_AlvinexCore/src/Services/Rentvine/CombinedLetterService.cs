/*
 * Downloads a single Rentvine letter or a bulk letter as a stream and saves it into blob storage,
 * returning a result that wraps the saved blob's definition. Both public methods follow the same
 * path. Each builds a GET request through the base class's BuildRequest and sends it for a stream.
 * If the API returns no file name, a subdomain-and-ID PDF name is used instead.
 * StreamToAzureFileDefinition then describes the blob, and the stream goes to the caller-supplied
 * blob service. Exceptions inside either method are caught, logged and reported through the outer
 * result's Message instead of propagating.
 */
using Alvinex.Core.BlobStorage;
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.Rentvine;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Numerics;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    /// <summary>
    /// Adds only a logger to RentvineServiceBase, which supplies BuildRequest for the Rentvine
    /// endpoints used here.
    /// </summary>
    public class CombinedLetterService : RentvineServiceBase
    {
        private readonly Microsoft.Extensions.Logging.ILogger<CombinedLetterService> _logger;
        public CombinedLetterService(Microsoft.Extensions.Logging.ILogger<CombinedLetterService> logger, IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
            _logger = logger;
        }
        /// <summary>
        /// GetLetter has three outcomes. On success, both the outer result and the inner
        /// MailFuzeResult have IsSuccess set to true. If the API returns no stream, only Value is
        /// set, and it carries a message. If an exception is thrown, only the outer Message is set.
        /// subdomain is used only in the fallback file name, and workingDir only shapes the blob's
        /// path.
        /// </summary>
        public async Task<CorePFResult<MailFuzeResult>> GetLetter(Alvinex.Core.BlobStorage.IBlobService blobService, string targetContainer, string workingDir, string subdomain, int letterID, CancellationToken cancellationToken = default)
        {
            CorePFResult<MailFuzeResult> retVal = new CorePFResult<MailFuzeResult>();
            // Every outcome reports the DownloadFile status, because no other processing step
            // happens in this method.
            MailFuzeResult.ProcessStatus mfStatus = MailFuzeResult.ProcessStatus.DownloadFile;

            try
            {
                // 1. Download the file from Rentvine
                var request = await BuildRequest($"api/manager/letters/{letterID}/download");
                // The same cancellation token is passed to both the download and the blob save, so
                // one cancellation can stop either step.
                StreamInfo retStream = await request.SendAsyncForStream(cancellationToken: cancellationToken);
                //temporary name if we can't get a file name
                var fileName = retStream.FileName ?? $"{subdomain}-{letterID}.pdf";

                // With no content stream, nothing is written to blob storage and no exception is
                // thrown. The fallback name covers a missing file name, for example subdomain
                // "acme" and letterID 42 give "acme-42.pdf".
                if (retStream.ContentStream != null)
                {

                    //create a file info object for saving to blob storage
                    var azureBlob = StreamToAzureFileDefinition(targetContainer, workingDir, fileName);

                    // Create request using stream version - best than temp file approach
                    var blobRequest = new Alvinex.Core.BlobStorage.SaveBlobStreamRequest(retStream.ContentStream, azureBlob);
                    // The response stream is handed straight to the blob service, so the letter is
                    // never buffered to a local file.
                    await blobService.SaveAsync(blobRequest, cancellationToken);

                    retVal.IsSuccess = true;
                    retVal.Value = new MailFuzeResult
                    {
                        IsSuccess = true,
                        Status = mfStatus,
                        Value = azureBlob,

                    };

                }
                else
                {
                    // On this path the outer IsSuccess is not set and the outer Message stays
                    // unset, so callers must read Value.Message to learn why.
                    retVal.Value = new MailFuzeResult
                    {
                        Status = mfStatus,
                        Message = $"Could not download stream for {fileName}"
                    };
                }

            }
            catch (Exception exc)
            {
                // The exception is logged with a structured Message property, and the same text is
                // copied into the result for callers.
                _logger.LogError(exc, "Exception occurred in GetLetter caused by {Message}", exc.Message);
                retVal.Message = "Exception occurred in GetLetter caused by " + exc.Message;
            }

            return retVal;


        }

        /// <summary>
        /// Mirrors GetLetter but calls the bulk-letter download endpoint, and uses bulkLetterID in
        /// the fallback name.
        /// </summary>
        public async Task<CorePFResult<MailFuzeResult>> GetMassLetter(Alvinex.Core.BlobStorage.IBlobService blobService, string targetContainer, string workingDir, string subdomain, int bulkLetterID, CancellationToken cancellationToken = default)
        {

            CorePFResult<MailFuzeResult> retVal = new CorePFResult<MailFuzeResult>();
            MailFuzeResult.ProcessStatus mfStatus = MailFuzeResult.ProcessStatus.DownloadFile;

            try
            {
                // 1. Download the file from Rentvine
                var request = await BuildRequest($"api/manager/letters/bulk/{bulkLetterID}/download");
                StreamInfo retStream = await request.SendAsyncForStream(cancellationToken: cancellationToken);
                //temporary name if we can't get a file name
                var fileName = retStream.FileName ?? $"{subdomain}-{bulkLetterID}.pdf";

                if (retStream.ContentStream != null)
                {

                    //create a file info object for saving to blob storage
                    var azureBlob = StreamToAzureFileDefinition(targetContainer, workingDir, fileName);

                    // Create request using stream version - best than temp file approach
                    var blobRequest = new SaveBlobStreamRequest(retStream.ContentStream, azureBlob);
                    await blobService.SaveAsync(blobRequest, cancellationToken);

                    retVal.IsSuccess = true;
                    retVal.Value = new MailFuzeResult
                    {
                        IsSuccess = true,
                        Status = mfStatus,
                        Value = azureBlob,

                    };

                }
                else
                {
                    retVal.Value = new MailFuzeResult
                    {
                        Status = mfStatus,
                        Message = $"Could not download stream for {fileName}"
                    };
                }

            }
            catch (Exception exc)
            {
                // The log and result text name GetMassLetter so its failures can be told apart
                // from GetLetter's.
                _logger.LogError(exc, "Exception occurred in GetMassLetter caused by {Message}", exc.Message);
                retVal.Message = "Exception occurred in GetMassLetter caused by " + exc.Message;
            }
            return retVal;
        }

        /// <summary>
        /// Picks a content type from the blob name's extension, defaulting to
        /// application/octet-stream. For example, "acme-42.pdf" maps to application/pdf. It then
        /// pairs the container, the working-dir path and the name in one definition. No file is
        /// created on disk here.
        /// </summary>
        private AzureFileDefinition StreamToAzureFileDefinition(string targetContainer, string workingDir, string blobName)
        {
            // Fallback to extension-based content type
            var contentType = "application/octet-stream";
            var fileExtensionContentTypeProvider = new Microsoft.AspNetCore.StaticFiles.FileExtensionContentTypeProvider();
            if (fileExtensionContentTypeProvider.TryGetContentType(blobName, out var detectedContentType))
            {
                contentType = detectedContentType;
            }
            // Path.Combine joins the directory and name with the platform separator, for example
            // "work" and "acme-42.pdf" give "work/acme-42.pdf" on Linux.
            var tempFilePath = Path.Combine(workingDir, blobName);

            var azureBlob = new AzureFileDefinition(
                targetContainer,
                tempFilePath,
                blobName, contentType);

            return azureBlob;
        }


    }
}
