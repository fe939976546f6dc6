namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents the available includes for Owner queries in the API.
    /// </summary>
    public enum OwnerIncludes
    {
        /// <summary>
        /// Include portfolios associated with the owner.
        /// </summary>
        Portfolios
    }

    /// <summary>
    /// Provides extension methods for <see cref="OwnerIncludes"/>.
    /// </summary>
    public static class OwnerIncludesExtensions
    {
        /// <summary>
        /// Converts an <see cref="OwnerIncludes"/> value to its string representation.
        /// </summary>
        /// <param name="include">The owner include value.</param>
        /// <returns>The string value for the include.</returns>
        /// <exception cref="ArgumentException">Thrown if the include is unknown.</exception>
        public static string ToValue(this OwnerIncludes include)
        {
            // A member with no case throws ArgumentException, so add any new member here at the
            // same time as to the enum.
            return include switch
            {
                OwnerIncludes.Portfolios => "portfolios",
                _ => throw new ArgumentException($"Unknown include: {include}")
            };
        }
    }
}
