using Alvinex.Core.Models.Common;
using Alvinex.Core.Models.SendMail;
using KellermanSoftware.AddressParser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Alvinex.Core.MailFuze
{
    /// <summary>
    /// Works out a return address for each property from platform data, falling back to the
    /// client's own address.
    /// </summary>
    public static class ReturnAddressMappingHelper
    {
        /// <summary>
        /// Maps return addresses for a given client and property IDs using the provided methods.
        /// </summary>
        /// <typeparam name="T">Type of property data.</typeparam>
        /// <param name="client">Client information for mapping.</param>
        /// <param name="returnAddressMethod">Method for determining return address.</param>
        /// <param name="propertyIDs">List of property IDs to query.</param>
        /// <param name="getProperties">Function to retrieve property data by IDs.</param>
        /// <param name="doMapping">Function to map property data to return address information.</param>
        /// <returns>Tuple containing the property data response and a dictionary of return addresses.</returns>
        public static async Task<(CorePFDataResponse<T> response, IDictionary<int, (bool IsRecAddress, ClientInfo client)> mapped)> MapAddresses<T>(ClientInfo client, ReturnAddressMethod returnAddressMethod, List<int> propertyIDs, Func<List<int>, Task<CorePFDataResponse<T>>> getProperties, Func<CorePFDataResponse<T>, IEnumerable<(int ID, string Name, Address Address)>> doMapping)
        {
            // Starts null, and stays null unless the property fetch succeeds with a list.
            CorePFDataResponse<T>? properties = null;
            IDictionary<int, (bool IsRecAddress, ClientInfo client)>? map = null;

            // Properties are only fetched for the Recipient method; every other method gets an
            // empty, successful response, so the map ends up empty.
            if (returnAddressMethod == ReturnAddressMethod.Recipient)
            {
                properties = await getProperties(propertyIDs);
            }
            else
            {
                properties = new CorePFDataResponse<T>
                {
                    ReturnCode = 0,
                    ValueList = new List<T>()
                };
            }

            // On a non-zero return code or a null list, the map stays null and the response is
            // handed back unchanged.
            if (properties.ReturnCode == 0 && properties.ValueList != null)
            {
                var addyParser = new AddressParser("ADDRESS_PARSER_LICENSE_CODE", "ADDRESS_PARSER_LICENSE_KEY");
                // A property address counts only when name, street and city are non-empty and the
                // parser accepts both the state abbreviation and the postal code.
                bool isValidRetAddress(string name, Address address)
                {
                    if (address != null
                        && !string.IsNullOrEmpty(name)
                        && !string.IsNullOrEmpty(address.Street)
                        && !string.IsNullOrEmpty(address.City)
                        && addyParser.IsValidStateAbbreviation(address.State)
                        && addyParser.IsValidZipCode(address.PostalCode)
                        )
                        return true;

                    return false;
                }
                // Valid addresses become a new ClientInfo under the client's ID, with the property
                // name as company name; invalid ones fall back to the given default.
                ClientInfo getReturnAddress(string name, Address address, ClientInfo defaultAddress) => (isValidRetAddress(name, address)) ? new ClientInfo()
                {
                    ClientID = client.ClientID,
                    CompanyName = name,
                    Street1 = address?.Street ?? string.Empty,
                    City = address?.City ?? string.Empty,
                    StateCode = address?.State ?? string.Empty,
                    PostalCode = address?.PostalCode ?? string.Empty
                } : defaultAddress;

                // The flag records whether the property's own address was used. Duplicate property
                // IDs make ToDictionary throw.
                map = doMapping(properties).ToDictionary(y => y.ID, y => (isValidRetAddress(y.Name, y.Address), getReturnAddress(y.Name, y.Address, client)));
            }

            // The map may be null; callers must check for it.
            return (properties, map);
        }
    }
}
