/*
 * A manager user's key, name and email; each text field defaults to empty rather than null.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccManagerUser
{
    public string UserKey { get; set; } = string.Empty;

    public string FirstName { get; set; } = string.Empty;

    public string LastName { get; set; } = string.Empty;

    public string Email { get; set; } = string.Empty;
}
