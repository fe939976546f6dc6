using Alvinex.Core.Models.RentManager;
using Alvinex.Core.Settings;
using Microsoft.Extensions.Logging;

namespace Alvinex.Core.Models.Settings;

/// <summary>
/// Provides methods to load localized constants from RentManager system preferences into a <see cref="IxbeTixLocalizedConstants"/> object.
/// </summary>
public class RentManagerLocalizedConstantsService : 
    IIxbeTixLocalizedConstantsService
{
    /// <summary>
    /// These names are the preference keys requested from Rent Manager. Only some of them are read
    /// back into properties below.
    /// </summary>
    private static readonly string[] rentManagerConstants =
    [
        "ManagementCompanyProperty",
        "ManagementCompanyVendor",
        "BalanceWhereOwnerOverdraftOccurs",
        "OwnerOverDraftOwnerShipLevel",
        "DefaultBillTerms",
        "RequireCategoryForHistoryNotes"
    ];

    private readonly IPFDataSystem _pfDataSystem;

    /// <summary>
    /// Initializes a new instance of the <see cref="RentManagerLocalizedConstantsService"/> class.
    /// </summary>
    /// <param name="pfDataSystem">The data system to query for RentManager system preferences.</param>
    public RentManagerLocalizedConstantsService(IPFDataSystem pfDataSystem)
    {
        _pfDataSystem = pfDataSystem;
    }

    /// <summary>
    /// Loads localized constants from RentManager system preferences into the provided properties object.
    /// </summary>
    /// <param name="logger">Logs information</param>
    /// <param name="rentManagerRestUrl">The URL for the RentManager REST service.</param>
    /// <param name="partnerToken">The partner token used for authentication with the RentManager REST service.</param>
    /// <param name="ixbeTixConstants">A reference to the <see cref="IIxbeTixConstants"/> that is used to create the localized constants with..</param>
    /// <returns>The loaded localized constants.</returns>
    public IIxbeTixLocalizedConstants LoadConstants(ILogger logger, string rentManagerRestUrl, string partnerToken, IIxbeTixConstants ixbeTixConstants)
    {
        logger.LogTrace("IxbeTixLocalizedConstants LoadConstants started");
        IIxbeTixLocalizedConstants ret = new RentManagerLocalizedConstants();
        var constants = new Dictionary<string, string>();

        // Builds a quoted, comma-separated list, for example
        // 'ManagementCompanyProperty','ManagementCompanyVendor',... Adding a name to the array
        // adds it to the request.
        var sqlList = "'" + string.Join("','", rentManagerConstants) + "'";
        logger.LogDebug("Loading the following Localized Constants from URL [{0}]; {1}", rentManagerRestUrl, sqlList);
        var data = _pfDataSystem.GetRentManagerSystemPreferences(rentManagerRestUrl, partnerToken, sqlList, logger);

        // When nothing comes back, an error is logged and the constants are returned with no
        // property assigned.
        if (data == null || data.Rows.Count == 0)
        {
            logger.LogError("Did not get any Localized Constants from Rent Manager.");
        }
        else
        {
            // Convert Preferences to a dictionary
            string? preference = null;
            string? preferenceValue = null;
            foreach (System.Data.DataRow row in data.Rows)
            {
                preference = row["Preference"]?.ToString();
                preferenceValue = row["PreferenceValue"]?.ToString();
                if (preference != null && preferenceValue != null)
                {
                    // A preference name returned twice makes Dictionary.Add throw an
                    // ArgumentException.
                    constants.Add(preference, preferenceValue);
                    logger.LogDebug("Property {preference}: loaded value [{preferenceValue}]", preference, preferenceValue);
                }
            }

            // Populate the properties

            ret.PropertyManagementCompanyPropertyID = -1;
            if (constants.ContainsKey("ManagementCompanyProperty") &&
                !string.IsNullOrEmpty(constants["ManagementCompanyProperty"]))
            {
                if (int.TryParse(constants["ManagementCompanyProperty"], out int val))
                {
                    ret.PropertyManagementCompanyPropertyID = val;
                }
            }

            ret.PropertyManagementCompanyVendorID = -1;
            if (constants.ContainsKey("ManagementCompanyVendor") &&
                !string.IsNullOrEmpty(constants["ManagementCompanyVendor"]))
            {
                if (int.TryParse(constants["ManagementCompanyVendor"], out int val))
                {
                    ret.PropertyManagementCompanyVendorID = val;
                }
            }


            // This ID gets no -1 fallback. When the preference is missing or not an integer, the
            // property keeps whatever value the new object started with.
            if (constants.ContainsKey("DefaultBillTerms") &&
                int.TryParse(constants["DefaultBillTerms"], out int dbtp))
            {
                ret.DefaultBillTermID = dbtp;
            }

            ret.RequireCategoryForHistoryNotes = false;
            if (constants.ContainsKey("RequireCategoryForHistoryNotes") &&
                !string.IsNullOrEmpty(constants["RequireCategoryForHistoryNotes"]))
            {
                // bool.TryParse accepts only "true" or "false", ignoring case. A value such as "1"
                // leaves the flag false.
                if (bool.TryParse(constants["RequireCategoryForHistoryNotes"], out bool val))
                {
                    ret.RequireCategoryForHistoryNotes = val;
                }
            }
        }

        logger.LogTrace("IxbeTixLocalizedConstants LoadConstants complete");
        return ret;
    }
}
