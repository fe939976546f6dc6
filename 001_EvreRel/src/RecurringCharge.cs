using System;
using System.Collections.Generic;
using System.Linq;
using RenriBex;
using static RenriBex.RentManagerAPIHelper;

namespace EvreRel
{
    /// <summary>
    /// Override the RenriBex RecurringCharge entity, to add FromDate and ToDate, which are not in the RenriBex.RecurringCharge version.
    /// </summary>
    public class RecurringCharge : RenriBex.RecurringCharge
    {
        /// <summary>
        /// Gets or sets the date when the operation begins.
        /// </summary>
        public DateTime? FromDate { get; set; }
        /// <summary>
        /// Gets or sets the target date used by the operation. 
        /// </summary>
        /// <remarks>Set to a nullable DateTime to indicate that no to-date is specified.</remarks>
        public DateTime? ToDate { get; set; }
        /// <summary>
        /// Gets or sets the charge type of the recurring charge.
        /// </summary>
        public ChargeType ChargeType { get; set; }
        /// <summary>
        /// Gets or sets the tenants associated with the current instance, from the Tenant embed.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Tenant")]
        public RenriBex.Tenants Tenants { get; set; }
        /// <summary>
        /// Requests the recurring charges from Rent Manager based on the provided filter criteria.
        /// </summary>
        /// <param name="RestURL">The URL of the Rent Manager rest api.</param>
        /// <param name="APIToken">The Rent Manager API token, accessed via the Rent Manager Integration gadget.</param>
        /// <param name="Filter">The filter criteria to provide to the Rent Manager API.</param>
        /// <returns>A PFDataResponse containing the recurring charges that meet the filter criteria.</returns>
        public RenriBex.PFDataResponse<RecurringCharge> GetRecurringCharges(string RestURL, string APIToken, GetRecurringChargesParms Filter)
        {                        
            // Create the filter expression
            string recurringChargeIDFilter = string.Empty;
            if (Filter.RecurringChargeIDs != null && Filter.RecurringChargeIDs.Count > 0)
            {
                // Each ID list becomes one "field,in,(a,b,c);" clause, so IDs 5, 9 and 12 give
                // "RecurringChargeID,in,(5,9,12);". A null or empty list adds no clause, which
                // leaves that field unfiltered rather than matching nothing.
                recurringChargeIDFilter = @"RecurringChargeID,in,(" + string.Join(",", Filter.RecurringChargeIDs.Select(x => x.ToString())) + ");";
            }
            string chargeTypeIDFilter = string.Empty;
            if (Filter.ChargeTypeIDs != null && Filter.ChargeTypeIDs.Count > 0)
            {
                chargeTypeIDFilter = @"ChargeTypeID,in,(" + string.Join(",", Filter.ChargeTypeIDs.Select(x => x.ToString())) + ");";
            }
            string entityKeyFilter = string.Empty;
            if (Filter.EntityKeyIDs != null && Filter.EntityKeyIDs.Count > 0)
            {
                entityKeyFilter = @"EntityKeyID,in,(" + string.Join(",", Filter.EntityKeyIDs.Select(x => x.ToString())) + ");";
            }
            string entityTypeFilter = string.Empty;
            // The entity type clause depends on EntityKeyIDs, not on EntityType, so EntityType is
            // only sent when at least one entity key is given.
            if (Filter.EntityKeyIDs != null && Filter.EntityKeyIDs.Count > 0)
            {
                entityTypeFilter = $"EntityType,eq,{Filter.EntityType};";
            }
            string dateFilter = string.Empty;
            // DateOnly.MinValue, the default of an unset DateOnly, means no date filter is
            // applied.
            if (Filter.ActiveAsOfDate != DateOnly.MinValue)
            {
                // A charge is active on the date when FromDate is on or before it and ToDate is on
                // or after it. For 2024-03-15 this gives
                // "FromDate,len,2024-03-15;ToDate,gen,2024-03-15;". The yyyy-MM-dd format keeps
                // the date text independent of the current culture.
                dateFilter = $"FromDate,len,{Filter.ActiveAsOfDate:yyyy-MM-dd};" +
                             $"ToDate,gen,{Filter.ActiveAsOfDate:yyyy-MM-dd};";
            }
            string tenantStatusFilter = string.Empty;
            if (Filter.TenantStatuses != null && Filter.TenantStatuses.Count > 0)
            {
                // Status strings are joined without quotes or escaping, so a value containing a
                // comma or a semicolon would split the clause.
                tenantStatusFilter = $"Tenant.Status,in,({string.Join(",", Filter.TenantStatuses)});";
            }
            string filterExpression = recurringChargeIDFilter + chargeTypeIDFilter + entityKeyFilter + entityTypeFilter + dateFilter + tenantStatusFilter;
            // Every clause ends in ';' as a separator. The trailing one is trimmed so the
            // expression ends on a clause, and when no filters are set the expression is empty.
            filterExpression = filterExpression.TrimEnd(';');

            // Create the field list
            string fields = "RecurringChargeID,EntityType,EntityKeyID,Frequency,ChargeTypeID,Amount,Comment,FromDate,ToDate," +
                (Filter.IncludeChargeType ? "ChargeType(ChargeTypeID,Name,Description,GLAccountID,DefaultAmount)," : string.Empty) +
                (Filter.IncludeTenant ? "Tenant(TenantID,TenantDisplayID,FirstName,LastName)," : string.Empty);
            // The trailing comma comes from whichever part was appended last, including the base
            // list when neither embed is requested.
            fields = fields.TrimEnd(',');

            // Create the embeds string
            string embeds = (Filter.IncludeChargeType ? "ChargeType," : string.Empty) +
                (Filter.IncludeTenant ? "Tenant" : string.Empty);
            // The trim only matters when IncludeChargeType is set and IncludeTenant is not.
            // Requested embeds must also appear in the field list above, or their nested fields
            // are not selected.
            embeds = embeds.TrimEnd(',');

            // Create the API URI
            string uri = @"/RecurringCharges/Search";

            // Create the GetOptionsModel
            RentManagerAPIHelper.GetOptionsModel options = new RentManagerAPIHelper.GetOptionsModel()
            {                
                Embeds = embeds,
                FilterExpression = filterExpression,
                Fields = fields,
                PageNumber = -1,
                PageSize = -1
            };

            // Send the request via the RenriBex.RentManagerAPIHelper
            RentManagerAPIHelper helper = new RentManagerAPIHelper();
            // PageNumber and PageSize of -1 are passed unchanged to the helper, and the search is
            // sent as a POST to /RecurringCharges/Search.
            PFDataResponse<RecurringCharge> response = helper.PostRentManagerData<RecurringCharge>(RestURL, APIToken, uri, options);
            return response;
        }

        /// <summary>
        /// Represents the parameters used to filter results when retrieving recurring charges.
        /// </summary>
        public class GetRecurringChargesParms
        {
            /// <summary>
            /// Gets or sets the list of recurring charge IDs to include in a specified process.
            /// </summary>
            public List<int> RecurringChargeIDs { get; set; }
            /// <summary>
            /// Gets or sets the collection of charge type identifiers associated with the recurring charge.
            /// </summary>
            public List<int> ChargeTypeIDs { get; set; }
            /// <summary>
            /// Gets or sets the list of entity key IDs associated with the current context.
            /// </summary>
            public List<int> EntityKeyIDs { get; set; }
            /// <summary>
            /// Gets or sets the type of entity represented by this instance.
            /// </summary>
            public RenriBex.RentManagerAPIHelper.EntityType EntityType { get; set; } 
            /// <summary>
            /// Gets or sets the date used to determine whether the operation is active.
            /// </summary>
            public DateOnly ActiveAsOfDate { get; set; }
            /// <summary>
            /// Gets or sets the collection of tenant status values used to filter results.
            /// </summary>
            /// <remarks>Each string in the collection represents a unique tenant status to include. This
            /// property can be used to filter query results by one or more tenant statuses, such as "Active" or
            /// "Inactive".</remarks>
            public List<string> TenantStatuses { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether the charge type should be included.
            /// </summary>
            public bool IncludeChargeType { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether tenant information should be included in the request.
            /// </summary>
            public bool IncludeTenant { get; set; }
        }
    }
}
