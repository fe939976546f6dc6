namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents the available includes for Tenant queries in the API.
    /// </summary>
    public enum TenantIncludes
    {
        /// <summary>
        /// Include leases associated with the tenant.
        /// </summary>
        Leases
    }

    /// <summary>
    /// Provides extension methods for <see cref="TenantIncludes"/>.
    /// </summary>
    public static class TenantIncludesExtensions
    {
        /// <summary>
        /// Converts a <see cref="TenantIncludes"/> value to its string representation.
        /// </summary>
        /// <param name="include">The tenant include value.</param>
        /// <returns>The string value for the include.</returns>
        /// <exception cref="ArgumentException">Thrown if the include is unknown.</exception>
        public static string ToValue(this TenantIncludes include)
        {
            // A member with no case throws ArgumentException, so new members need a matching
            // string here.
            return include switch
            {
                TenantIncludes.Leases => "leases",
                _ => throw new ArgumentException($"Unknown include: {include}")
            };
        }
    }
}
