/*
 * Supplies name-to-value header pairs for outgoing API requests as a dictionary.
 */
using System.Collections.Generic;

namespace Alvinex.Core.ResilientApi
{
    public interface IApiRequestHeaderProvider
    {
        IDictionary<string, string> GetHeaders();
    }
}
