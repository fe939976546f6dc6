/*
 * Describes a community by id and name, with member Guids and addresses in lists that start empty
 * rather than null.
 */
namespace Alvinex.Core.Models.ManageAmerica;

using Alvinex.Core.Models.Common;

public class DccCommunity
{
    public int CommunityId { get; set; }

    public string CommunityName { get; set; } = "";

    public IList<Guid> Members { get; set; } = new List<Guid>();

    public IList<Address> Addresses { get; set; } = new List<Address>();
}
