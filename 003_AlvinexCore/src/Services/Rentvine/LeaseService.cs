/*
 * Reads a single Rentvine lease, with optional includes, and lists the tenants of a lease.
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
    public class LeaseService : RentvineServiceBase
    {
        public LeaseService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {

        }
        /// <summary>
        /// The lease ID is added as a route segment after the trailing-slash base path, not
        /// interpolated into the string. Only the Includes property is sent as a query parameter,
        /// and a null parameters object is replaced with a default one.
        /// </summary>
        public async Task<GetLeaseReturn?> GetLease(int leaseID, LeaseQueryParameters? leaseQueryParameters = null)
        {
            leaseQueryParameters ??= new LeaseQueryParameters();

            var request = await BuildRequest($"api/manager/leases/");

            request.AddRouteSegment(leaseID);

            var queryHeaders = QueryParameterUtilities.ObjectToQueryParameters(leaseQueryParameters, "Includes");
            request.AddParameters(queryHeaders);

            return await request.SendAsync<GetLeaseReturn>();

        }

        /// <summary>
        /// Unlike GetLease, the ID is interpolated directly, for example 88 gives
        /// api/manager/leases/88/tenants. No query parameters are sent.
        /// </summary>
        public async Task<List<GetLeaseTenantsReturn>?> GetLeaseTenants(int leaseID)
        {
            var request = await BuildRequest($"api/manager/leases/{leaseID}/tenants");

            return await request.SendAsync<List<GetLeaseTenantsReturn>>();
        }
    }
}
