/*
 * Fetches templates from the remote API, optionally filtered by a since date and a user name, and
 * returns an empty list when the response body is null. The request carries whatever auth and
 * paging settings DccServiceBase holds for this instance.
 */
using Alvinex.Core.Models.ManageAmerica;
using System.Globalization;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccTemplateService : DccServiceBase
    {
        public DccTemplateService(IManageAmericaApiClientFactory manageAmericaApiClientFactory) : base(manageAmericaApiClientFactory)
        {

        }

        public async Task<IList<DccTemplate>> GetTemplates(DateTime? sinceDate, string? ofUser)
        {
            var request = await BuildRequest("/api/v1/Template");
            if (sinceDate.HasValue)
            {
                // Uses the same invariant month-day-year format as the batch and document queries.
                string formatedDate = sinceDate.Value.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture);
                request.AddParameter("sinceDate", formatedDate);
            }
            if (ofUser != null && !string.IsNullOrEmpty(ofUser))
            {
                request.AddParameter("ofUser", ofUser);
            }

            var response = await request.SendAsync<List<DccTemplate>>();
          
            var retVal = response ?? new List<DccTemplate>();
            return retVal;
        }
    }
}
