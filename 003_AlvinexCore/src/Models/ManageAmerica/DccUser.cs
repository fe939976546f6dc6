/*
 * A user as DccManagerUser holds one, plus an active flag and a list of community ids that starts
 * empty, not null.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccUser
{
    public string UserKey { get; set; } = string.Empty;

    public string FirstName { get; set; } = string.Empty;

    public string LastName { get; set; } = string.Empty;

    public string Email { get; set; } = string.Empty;

    public bool IsActive { get; set; }

    public IList<int> Communities { get; set; } = new List<int>();
}
