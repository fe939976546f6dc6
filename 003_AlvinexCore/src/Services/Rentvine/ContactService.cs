/*
 * Fetches a Rentvine contact's addresses with one GET request and deserializes them into a list.
 */
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class ContactService : RentvineServiceBase
    {
        public ContactService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
        }

        /// <summary>
        /// contactID is placed straight into the path, for example 17 gives
        /// api/manager/contacts/17/addresses, and nothing here checks its value.
        /// </summary>
        public async Task<List<GetContactAddressesReturn>> GetContactAddresses(int contactID)
        {
            var request = await BuildRequest($"api/manager/contacts/{contactID}/addresses");

            return await request.SendAsync<List<GetContactAddressesReturn>>();
        }
    }
}
