/*
 * Builds localized constants from Rent Manager access values and an already loaded
 * IIxbeTixConstants.
 */
using Microsoft.Extensions.Logging;

namespace Alvinex.Core.Models.Settings
{
    public interface IIxbeTixLocalizedConstantsService
    {
        IIxbeTixLocalizedConstants LoadConstants(ILogger logger, string rentManagerRestUrl,
            string partnerToken, IIxbeTixConstants ixbeTixConstants);
    }
}
