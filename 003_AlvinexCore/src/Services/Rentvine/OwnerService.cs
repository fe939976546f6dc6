/*
 * Searches Rentvine owners with paging and an active filter, and fetches a single owner record by
 * contact ID as raw text.
 */
using Alvinex.Core.Models.Rentvine.QueryParameters;
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Utilities.Rentvine;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class OwnerService : RentvineServiceBase
    {
        public OwnerService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
        }

        /// <summary>
        /// A null argument becomes a default instance. Only IsActive, Page and PageSize are sent as
        /// query parameters, so Includes has no effect on this search.
        /// </summary>
        public async Task<List<GetOwnersReturn>?> GetOwners(OwnerQueryParameters? ownerQueryParameters = null)
        {
            ownerQueryParameters ??= new OwnerQueryParameters();

            var request = await BuildRequest("api/manager/owners/search");

            var queryHeaders = QueryParameterUtilities.ObjectToQueryParameters(ownerQueryParameters, "IsActive", "Page", "PageSize");
            request.AddParameters(queryHeaders);

            return await request.SendAsync<List<GetOwnersReturn>>();
        }

        /// <summary>
        /// Appends contactID as a route segment after the search path and sends only Includes as a
        /// query parameter. The response is returned as a string, not deserialized into a model, so
        /// callers must parse it themselves.
        /// </summary>
        public async Task<string?> GetOwner(int contactID, OwnerQueryParameters? ownerQueryParameters = null)
        {
            ownerQueryParameters ??= new OwnerQueryParameters();

            var request = await BuildRequest("api/manager/owners/search/");

            var queryHeaders = QueryParameterUtilities.ObjectToQueryParameters(ownerQueryParameters, "Includes");

            request.AddRouteSegment(contactID);
            request.AddParameters(queryHeaders);

            return await request.SendAsync<string>();
        }
    }
}
