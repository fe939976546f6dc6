namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents the available includes for Vendor queries in the API.
    /// </summary>
    public enum VendorIncludes
    {
        /// <summary>
        /// Include tax adjustments associated with the vendor.
        /// </summary>
        TaxAdjustments
    }

    /// <summary>
    /// Provides extension methods for <see cref="VendorIncludes"/>.
    /// </summary>
    public static class VendorIncludesExtensions
    {
        /// <summary>
        /// Converts a <see cref="VendorIncludes"/> value to its string representation.
        /// </summary>
        /// <param name="include">The vendor include value.</param>
        /// <returns>The string value for the include.</returns>
        /// <exception cref="ArgumentException">Thrown if the include is unknown.</exception>
        public static string ToValue(this VendorIncludes include)
        {
            // The returned string is sent to the API as given; a member with no case throws
            // ArgumentException.
            return include switch
            {
                VendorIncludes.TaxAdjustments => "taxAdjustments",
                _ => throw new ArgumentException($"Unknown include: {include}")
            };
        }
    }
}
