/*
 * Uploads a caller-supplied stream to the Rentvine files endpoint as multipart content. Optional
 * query parameters can link the file to an object or path.
 */
using Alvinex.Core.Models.Rentvine.QueryParameters;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using System;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class FileService : RentvineServiceBase
    {
        public FileService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {

        }
        /// <summary>
        /// The caller keeps ownership of fileStream, and nothing here rewinds it, so it must
        /// already be positioned at the start of the data.
        /// </summary>
        public async Task<UploadFileReturn?> UploadFile(Stream fileStream, string name, FileQueryParameters? fileQueryParameters = null)
        {
            // A null argument is replaced with a default instance so ObjectToQueryParameters
            // always receives an object.
            fileQueryParameters ??= new FileQueryParameters();
            var request = await BuildRequest("api/manager/files", HttpMethod.Post);

            // Only these four properties are turned into query parameters; any other property on
            // the parameters object is not sent.
            var queryHeaders = QueryParameterUtilities.ObjectToQueryParameters(fileQueryParameters, "ObjectTypeID", "ObjectID", "PathID", "Includes");
            request.AddParameters(queryHeaders);

            // The content type is fixed at application/octet-stream whatever the name's extension.
            request.WithFile("file", fileStream, name, "application/octet-stream");
            return await request.SendAsync<UploadFileReturn>();

        }
    }
}
