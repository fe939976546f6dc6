/*
 * Read-only view of Rent Manager REST access values, an integration-partner flag and the client
 * integrations list.
 */
using System.Collections.Generic;
using Alvinex.Core.Models.Settings;

namespace Alvinex.Core.Settings
{
    public interface ISecurityConstants
    {
        string RentManagerRestURL { get; }
        string PartnerToken { get; }
        bool IsIntegrationPartner { get; }
        IList<ClientIntegration> ClientIntegrations { get; }
    }
}
