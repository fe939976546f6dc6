/*
 * Fetches recurring charges from a REST API and can link shared related objects onto them.
 * GetRecurringCharges turns the set members of a GetRecurringChargesParms into filter items and
 * sends one GET for the recurringcharges resource through APIManager. It then deserializes the
 * JSON array into RecurringCharge objects and keeps the raw JSON on the response next to the
 * items. The two Include flags decide whether the charges get ChargeType or Tenants objects shared
 * among related charges.
 */
using Newtonsoft.Json;
using RenriBex;
using System;
using System.Collections.Generic;
using System.Linq;

namespace EvreRel
{
    public class RecurringCharge : RenriBex.RecurringCharge
    {
        public DateTime? FromDate { get; set; }
        public DateTime? ToDate { get; set; }
        /// <summary>
        /// GetRecurringCharges fills this when IncludeChargeType is true, and charges with the same
        /// ChargeTypeID then share one instance.
        /// </summary>
        public ChargeType ChargeType { get; set; }
        /// <summary>
        /// GetRecurringCharges fills this when IncludeTenant is true, and it is shared across
        /// charges with the same EntityKeyID.
        /// </summary>
        public Tenants Tenants { get; set; }

        /// <summary>
        /// Filter must not be null, since its members are read without a check.
        /// </summary>
        public PFDataResponse<RecurringCharge> GetRecurringCharges(string RestURL, string APIToken, GetRecurringChargesParms Filter)
        {
            FilterItem itm;
            string JSONResponse;
            APIManager rma;
            PFDataResponse<RecurringCharge> ret;
            string _EntityType;
            List<RecurringCharge> _TenantItems;
            List<FilterItem> filters;

            filters = new List<FilterItem>();
            // Each list adds a filter only when it is non-null, with its values joined by a pipe,
            // so IDs 3 and 7 become "3|7".
            if (Filter.RecurringChargeIDs != null)
            {
                itm = new FilterItem();
                itm.FilterName = "Record ID";
                itm.FilterType = "filterNumericList";
                itm.FilterValue = string.Join("|", Filter.RecurringChargeIDs);
                filters.Add(itm);
            }

            if (Filter.ChargeTypeIDs != null)
            {
                itm = new FilterItem();
                itm.FilterName = "ChargeType ID";
                itm.FilterType = "filterNumericList";
                itm.FilterValue = string.Join("|", Filter.ChargeTypeIDs);
                filters.Add(itm);
            }

            if (Filter.EntityKeyIDs != null)
            {
                itm = new FilterItem();
                itm.FilterName = "Entity Key ID";
                itm.FilterType = "filterNumericList";
                itm.FilterValue = string.Join("|", Filter.EntityKeyIDs);
                filters.Add(itm);
            }

            if (Filter.TenantStatuses != null)
            {
                itm = new FilterItem();
                itm.FilterName = "Tenant Status";
                itm.FilterType = "filterTextList";
                itm.FilterValue = string.Join("|", Filter.TenantStatuses);
                filters.Add(itm);
            }

            // Lease, Tenants and Unit map to their own names, and any other set value falls
            // through to "Property".
            if (Filter.EntityType != RentManagerAPIHelper.EntityType.NotSet)
            {
                _EntityType = "Property";
                switch (Filter.EntityType)
                {
                    case RentManagerAPIHelper.EntityType.Lease:
                        _EntityType = "Lease";
                        break;
                    case RentManagerAPIHelper.EntityType.Tenants:
                        _EntityType = "Tenant";
                        break;
                    case RentManagerAPIHelper.EntityType.Unit:
                        _EntityType = "Unit";
                        break;
                }

                itm = new FilterItem();
                itm.FilterName = "Entity Type";
                itm.FilterType = "filterTextList";
                itm.FilterValue = _EntityType;
                filters.Add(itm);
            }

            rma = new APIManager();
            rma.OAuthToken = APIToken;
            rma.URL = RestURL;
            JSONResponse = rma.RunGet("recurringcharges", filters);

            ret = new PFDataResponse<RecurringCharge>();
            ret.JSONResult = JSONResponse;
            ret.Items = JsonConvert.DeserializeObject<List<RecurringCharge>>(JSONResponse);

            // A null result returns early, with JSONResult set and TotalItems left untouched.
            if (ret.Items == null)
            {
                return ret;
            }

            if (Filter.IncludeChargeType == true)
            {
                foreach (RecurringCharge crg in ret.Items)
                {
                    // Each pass creates a fresh ChargeType and gives it to every charge with this
                    // ID, so the last pass wins. For two charges of type 5, the first pass gives X
                    // to both, the second replaces it with Y, and both end up sharing Y.
                    if (crg.ChargeTypeID > 0)
                    {
                        _TenantItems = (from x in ret.Items
                                        where x.ChargeTypeID == crg.ChargeTypeID
                                        select x).ToList();
                        crg.ChargeType = new ChargeType();
                        for (int i = 0; i < _TenantItems.Count ();i++ )
                        {
                            _TenantItems[i].ChargeType = crg.ChargeType;
                        }
                    }
                }
            }


            if (Filter.IncludeTenant == true)
            {
                foreach (RecurringCharge crg in ret.Items)
                {
                    // The charge itself must be a tenant charge, but matches are found on
                    // EntityKeyID alone. Every charge in the list with that key gets the same
                    // Tenants object, whatever its EntityType, and the same last-pass replacement
                    // applies.
                    if (crg.ChargeTypeID > 0 && crg.EntityType == RentManagerAPIHelper.EntityTypeString(RentManagerAPIHelper.EntityType.Tenants))
                    {
                        _TenantItems = (from x in ret.Items
                                        where x.EntityKeyID == crg.EntityKeyID
                                        select x).ToList();
                        crg.Tenants = new Tenants();
                        for (int i = 0; i < _TenantItems.Count; i++)
                        {
                            _TenantItems[i].Tenants = crg.Tenants;
                        }
                    }
                }
            }

                // Linking adds or removes no items, so this equals the number of deserialized
                // charges.
                ret.TotalItems = ret.Items.Count();
            return ret;
        }

        /// <summary>
        /// Filter options for GetRecurringCharges; a null list or EntityType.NotSet leaves that
        /// filter out of the request.
        /// </summary>
        public class GetRecurringChargesParms
        {
            public List<int> RecurringChargeIDs { get; set; }
            public List<int> ChargeTypeIDs { get; set; }
            public List<int> EntityKeyIDs { get; set; }
            public RentManagerAPIHelper.EntityType EntityType { get; set; }
            public DateOnly ActiveAsOfDate { get; set; }
            public List<String> TenantStatuses {  get; set; }

            /// <summary>
            /// These flags control only the linking done after the fetch, not the request that is
            /// sent.
            /// </summary>
            public Boolean IncludeChargeType { get; set; }
            public Boolean IncludeTenant { get; set; }
        }

    }
}
