/*
 * Attaches a file already held in blob storage to a new Rentvine note. The file is read from the
 * blob service and uploaded to the files endpoint as multipart content. The returned FileID is
 * added to the note's FileAttachments before the note is posted. The upload must finish first,
 * because the note post needs that FileID. Any failed step throws, and AddNoteWithFile turns the
 * exception into a failed CorePFResult plus a log entry.
 */
using Alvinex.Core.BlobStorage;
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.Rentvine.PostParameters;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class CombinedNoteService : RentvineServiceBase
    {
        private readonly ILogger<CombinedNoteService> _logger;
        private readonly IRentvineApiClientFactory _rentvineApiClientFactory;

        public CombinedNoteService(ILogger<CombinedNoteService> logger, IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
            _logger = logger;
            _rentvineApiClientFactory = rentvineApiClientFactory;
        }
        /// <summary>
        /// Appends the uploaded FileID to the caller's notePostParameters, creating the list if it
        /// is null. Reusing the same parameters object for a second call therefore carries the
        /// first file's ID along too. IsSuccess is set only after the note post returns a non-null
        /// result.
        /// </summary>
        public async Task<CorePFResult> AddNoteWithFile(IBlobService blobService, AzureFileDefinition file, NotePostParameters notePostParameters, CancellationToken cancellationToken)
        {
            var retVal = new CorePFResult();
            var errorMessage = string.Empty;
            try
            {
                var uploadFileReturn = await UploadFile(blobService, file, cancellationToken);

                // A null upload result and a result without a FileID are told apart so the
                // exception message shows which case happened.
                if (uploadFileReturn == null)
                {
                    throw new Exception("Failed to upload file for note.");
                }
                else if (uploadFileReturn?.File?.FileID == null)
                {
                    throw new Exception("Received file upload return with empty FileID");
                }

                var fileId = uploadFileReturn.File.FileID;

                // The ??= step keeps any attachments the caller already listed and only creates
                // the list when there is none.
                notePostParameters.FileAttachments ??= new List<string>();
                notePostParameters.FileAttachments.Add(fileId);

                var addNoteReturn = await AddNote(notePostParameters);

                if (addNoteReturn == null)
                {
                    throw new Exception("Failed to write note.");
                }

                retVal.IsSuccess = true;

            }
            catch (Exception exc)
            {
                // The message has the form "<exception text>; Caused by: <errorMessage>", and the
                // log entry records the target ObjectID.
                retVal.Message = exc.Message + "; Caused by: " + errorMessage;
                _logger.LogError(exc, "Exception occurred attaching note to objectID {objectID} caused by {errorMessage}", notePostParameters.ObjectID, errorMessage);
            }

            return retVal;
        }

        /// <summary>
        /// Throws when the blob does not exist or has no content. Otherwise the content is copied
        /// into a MemoryStream and posted as multipart field "file" under the blob's bare file name
        /// and stored content type. For example, "work/acme-42.pdf" is sent as "acme-42.pdf". The
        /// blob download is not given the cancellation token, but the copy and the send are.
        /// </summary>
        private async Task<UploadFileReturn?> UploadFile(IBlobService blobService, AzureFileDefinition file, CancellationToken cancellationToken)
        {
            var blobResponse = await blobService.DownloadAsync(new DownloadBlobRequest(file));

            if (!blobResponse.Exists || blobResponse.Content == null)
            {
                throw new Exception("Could not find letter for attachment.");
            }

            var request = await BuildRequest("/api/manager/files", HttpMethod.Post);

            using var memoryStream = new MemoryStream();
            await blobResponse.Content.CopyToAsync(memoryStream, cancellationToken);
            // CopyToAsync leaves the position at the end of the stream, so without this reset the
            // upload would send no bytes.
            memoryStream.Position = 0;  // Reset position for reading

            request.WithFile(
                "file",
                memoryStream,
                Path.GetFileName(blobResponse.Name),
                blobResponse.ContentType);

            return await request.SendAsync<UploadFileReturn>(cancellationToken: cancellationToken);

        }

        /// <summary>
        /// Posts a JSON body built from the five named note properties. It is the same request
        /// NoteService.AddNote builds, and it runs without a cancellation token.
        /// </summary>
        private async Task<AddNoteReturn?> AddNote(NotePostParameters notePostParameters)
        {
            var request = await BuildRequest("api/manager/notes", HttpMethod.Post);

            var content = JsonUtilities.ToJsonContent(notePostParameters, "FileAttachments", "Tags", "Note", "ObjectID", "ObjectTypeID");
            request.WithContent(content);

            return await request.SendAsync<AddNoteReturn>();
        }
    }

}
