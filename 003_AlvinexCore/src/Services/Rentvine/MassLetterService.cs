/*
 * Gives read access to Rentvine bulk letters. It can list them with filters, fetch one by ID, list
 * its recipients, and return preview or download content as streams. Each method builds one GET
 * request through the base class and returns the deserialized response.
 */
using Alvinex.Core.Models.Rentvine.QueryParameters;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class MassLetterService : RentvineServiceBase
    {
        public MassLetterService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
        }

        /// <summary>
        /// A null argument becomes a default instance. Only Page, PageSize, DateTimeCreatedMin,
        /// ObjectTypeIDs and LetterTemplateIDs are sent as query parameters, so paging relies on
        /// the caller setting Page and PageSize.
        /// </summary>
        public async Task<List<GetMassLettersReturn>?> GetMassLetters(MassLetterQueryParameters? massLetterQueryParameters = null)
        {
            massLetterQueryParameters ??= new MassLetterQueryParameters();

            var request = await BuildRequest("api/manager/letters/bulk");

            var queryHeaders = QueryParameterUtilities.ObjectToQueryParameters(massLetterQueryParameters, "Page", "PageSize", "DateTimeCreatedMin", "ObjectTypeIDs", "LetterTemplateIDs");
            request.AddParameters(queryHeaders);

            return await request.SendAsync<List<GetMassLettersReturn>>();
        }

        /// <summary>
        /// As in LeaseService.GetLease, the ID is added as a route segment after the trailing-slash
        /// base path.
        /// </summary>
        public async Task<GetMassLetterReturn?> GetMassLetter(int bulkLetterID)
        {
            var request = await BuildRequest($"api/manager/letters/bulk/");

            request.AddRouteSegment(bulkLetterID);

            return await request.SendAsync<GetMassLetterReturn>();

        }

        /// <summary>
        /// Recipients of a bulk letter come from a sub-path keyed by the bulk letter ID.
        /// </summary>
        public async Task<List<GetMassLetterRecipientsReturn>?> GetMassLetterRecipients(int bulkLetterID)
        {
            var request = await BuildRequest($"api/manager/letters/bulk/{bulkLetterID}/recipients");

            return await request.SendAsync<List<GetMassLetterRecipientsReturn>>();
        }

        /// <summary>
        /// The preview and download endpoints differ only in their last path segment. Both return
        /// the raw body through SendAsync&lt;Stream&gt;.
        /// </summary>
        public async Task<Stream?> PreviewMassLetter(int bulkLetterID)
        {
            var request = await BuildRequest($"api/manager/letters/bulk/{bulkLetterID}/preview");

            return await request.SendAsync<Stream>();
        }

        /// <summary>
        /// Calls the same endpoint as CombinedLetterService.GetMassLetter, but returns the stream
        /// to the caller instead of saving it to blob storage.
        /// </summary>
        public async Task<Stream?> DownloadMassLetter(int bulkLetterID)
        {
            var request = await BuildRequest($"api/manager/letters/bulk/{bulkLetterID}/download");

            return await request.SendAsync<Stream>();
        }
    }
}
