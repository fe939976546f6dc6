namespace Alvinex.Core;

/// <summary>
/// The ways a tenant can be reached.
/// </summary>
public enum CommType
{
    Email = 1,
    Text = 2
}
