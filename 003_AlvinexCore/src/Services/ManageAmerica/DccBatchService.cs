/*
 * Queries batches from the remote API and fetches one batch's details, either as a single page or
 * as all pages merged into one object. Both methods start from BuildRequest in DccServiceBase,
 * which applies this instance's user, auth and paging settings. GetBatch therefore sets paging on
 * the instance before it builds its request.
 */
using Alvinex.Core.Models.ManageAmerica;
using System.Globalization;
using System.Text.Json;

namespace Alvinex.Core.Services.ManageAmerica
{
    public class DccBatchService : DccServiceBase
    {
        public DccBatchService(IManageAmericaApiClientFactory manageAmericaApiClientFactory) : base(manageAmericaApiClientFactory)
        {
         
        }

        public async Task<IList<DccBatch>> GetBatches(DateTime? sinceDate, int? communityId, string? ofUser, int? templateId)
        {
            var request = await BuildRequest("/api/v1/Batch");
    
            // Dates are sent as two-digit month, two-digit day and four-digit year joined by
            // hyphens. They are formatted with the invariant culture, so the server gets the same
            // text whatever the machine's locale.
            if (sinceDate.HasValue)
            {
                string formatedDate = sinceDate.Value.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture);
                request.AddParameter("sinceDate", formatedDate);
            }
            // A value of -1 means "no filter", the same as a missing value; templateId below
            // follows the same rule.
            if (communityId.HasValue && communityId.Value != -1)
            {
                request.AddParameter("ofCommunity", communityId);
            }

            if (ofUser != null && !string.IsNullOrEmpty(ofUser))
            {
                request.AddParameter("ofUser", ofUser);
            }

            if (templateId.HasValue && templateId.Value != -1)
            {
                request.AddParameter("templateID", templateId);
            }

            var response = await request.SendAsync<List<DccBatch>>();

            // A null body from the send becomes an empty list, so callers never receive null.
            var retVal = response ?? new List<DccBatch>();
            return retVal;
        }

        public async Task<DccBatchDetails> GetBatch(int batchId, int? pageNumber = null,
            CancellationToken cancellationToken = default)
        {
            if (pageNumber == null)
            {
                // These are passed as overrides, so this service's paging wins over later settings
                // that are not overrides, including ones set by a builder.
                // The selector gives the record total; the request works out the pages from it and
                // the page size (120 documents at 50 a page are 3 pages).
                ConfigurePaging(json => json.GetProperty("documentCount").GetInt32(),
                    PageSize, true);
                // Auto paging makes BuildRequest attach the count selector and page size to the
                // builder, and SendPagedAsync uses them to fetch every page.
                ConfigureAutoPaging(true, true);
            }
            else
            {
                // This is a non-override call, so a page size already forced by a builder override
                // stays in place.
                ConfigurePaging(PageSize, false);
            }

            var request = await BuildRequest($"/api/v1/Batch/{batchId}");
            if (pageNumber != null)
            {
                return await request.SendSinglePageAsync<DccBatchDetails>(pageNumber.Value);
            }

            // The first page is kept whole, including its non-document fields, and each later page
            // only adds its Documents. Pages of 50, 50 and 20 give one object holding 120
            // documents. If no pages come back, null is returned.
            DccBatchDetails? documentAggregate = null;
            var batchPages = await request.SendPagedAsync<DccBatchDetails>(null, cancellationToken);
            foreach (var dccBatch in batchPages)
            {
                if (documentAggregate == null)
                {
                    documentAggregate = dccBatch;
                }
                else
                {
                    documentAggregate.Documents.AddRange(dccBatch.Documents);
                }
            }

            return documentAggregate;
        }
    }
}
