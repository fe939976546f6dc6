/*
 * Posts a new note to Rentvine as a JSON body, without uploading any file.
 */
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.Rentvine.PostParameters;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class NoteService : RentvineServiceBase
    {
        public NoteService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
        }


        /// <summary>
        /// Only FileAttachments, Tags, Note, ObjectID and ObjectTypeID are serialized. Attachments
        /// must therefore already be uploaded file IDs. CombinedNoteService.AddNoteWithFile
        /// performs the upload and the attach in one call.
        /// </summary>
        public async Task<AddNoteReturn?> AddNote(NotePostParameters notePostParameters)
        {
            var request = await BuildRequest("api/manager/notes", HttpMethod.Post);

            var content = JsonUtilities.ToJsonContent(notePostParameters, "FileAttachments", "Tags", "Note", "ObjectID", "ObjectTypeID");
            request.WithContent(content);

            return await request.SendAsync<AddNoteReturn>();
        }

    }
}
