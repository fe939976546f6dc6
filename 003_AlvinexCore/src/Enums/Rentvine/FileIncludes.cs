namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents possible file includes for API queries.
    /// </summary>
    public enum FileIncludes
    {
        /// <summary>
        /// Include file details in the response.
        /// </summary>
        File
    }

    /// <summary>
    /// Extension methods for <see cref="FileIncludes"/>.
    /// </summary>
    public static class FileIncludesExtensions
    {
        /// <summary>
        /// Converts the <see cref="FileIncludes"/> value to its string representation.
        /// </summary>
        /// <param name="include">The file include value.</param>
        /// <returns>The string representation of the file include.</returns>
        public static string ToValue(this FileIncludes include)
        {
            // Every member must have a case here; a new member with no case throws
            // ArgumentException at run time, not at compile time.
            return include switch
            {
                FileIncludes.File => "file",
                _ => throw new ArgumentException($"Unknown include: {include}")
            };
        }
    }
}
