using Alvinex.Core.Services.ManageAmerica;
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Threading.Tasks;

namespace Alvinex.Core.Models.ManageAmerica
{
    /// <summary>
    /// Implements the User endpoints documented here: https://dev.appfolio.com/#!/MA/
    /// </summary>
    public class DccUserService : DccServiceBase
    {
        /// <summary>
        /// Paging reads "totalCount" from each response and requests 50 users per page.
        /// </summary>
        public DccUserService(IManageAmericaApiClientFactory manageAmericaApiClientFactory) : base(manageAmericaApiClientFactory)
        {
            ConfigurePaging((json) => json.GetProperty("totalCount").GetInt32(), pageSize: 50, false);
        }

        /// <summary>
        /// Returns all Users
        /// </summary>
        /// <param name="communityId"> Will return users for specific communities. </param>
        /// <returns><see cref="System.Collections.Generic.IList&lt;DccUser&gt;"/></returns>
        public async Task<IList<DccUser>> GetUsers(int? communityId)
        {
            var request = await BuildRequest("/api/v1/Users");
            // Both null and -1 mean no community filter, so the parameter is left off and every
            // community's users come back.
            if (communityId != null && communityId != -1)
            {
                request.AddParameter("communityID", communityId);
            }
            // A null result is turned into an empty list, so callers can enumerate without a null
            // check.
            return await request.SendAsync<List<DccUser>>() ?? new List<DccUser>();
        }
    }
}
