/*
 * Lists the managers of an agency through the Manage America client built by DccServiceBase, using
 * paged requests of 50.
 */
using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.RentManager;
using Alvinex.Core.ResilientApi;
using Alvinex.Core.Services.ManageAmerica;
using Alvinex.Core.Utilities;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Text.Json;
using System.Threading.Tasks;

namespace Alvinex.Core.Models.ManageAmerica
{
    public class DccManagerService : DccServiceBase
    {
        public DccManagerService(IManageAmericaApiClientFactory manageAmericaApiClientFactory) : base(manageAmericaApiClientFactory)
        {
            // The total row count is read from the response JSON's "totalCount" integer.
            // JsonElement.GetProperty throws KeyNotFoundException if that property is absent.
            ConfigurePaging((json) => json.GetProperty("totalCount").GetInt32(), pageSize: 50, false);
        }

        /// <summary>
        /// Returns all managers for an agency.
        /// </summary>
        /// <returns><see cref="System.Collections.Generic.IList&lt;DccManagerUser&gt;"/></returns>
        public async Task<IList<DccManagerUser>> GetUsers()
        {
            var response = await BuildRequest("/api/v1/Managers");

            // A null body is replaced by an empty list, so callers never receive null.
            return await response.SendAsync<List<DccManagerUser>>() ?? new List<DccManagerUser>();
        }
    }
}
