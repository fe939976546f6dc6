/*
 * Rent Manager preferences come back over REST as a DataTable, filtered by an optional preference
 * list, while system constants, client-location constants and single constant lookups each take a
 * database connection string.
 */
using System.Data;
using Alvinex.Core.Models.Common;
using Microsoft.Extensions.Logging;

namespace Alvinex.Core.Settings
{
    public interface IPFDataSystem
    {
        DataTable GetRentManagerSystemPreferences(string RestURL, string APIToken, string PreferenceList = "", ILogger logger = null);
        IPFDataResponse GetSystemConstants(string ConnectionString);
        IPFDataResponse GetOrCreateConstantValuesForClientAndLocation(string ConnectionString, int ClientID, int LocationID);
        DataTable GetClientLocationConstant(string ConnectionString, int ClientID, int LocationID, string ConstantCode);
    }
}
