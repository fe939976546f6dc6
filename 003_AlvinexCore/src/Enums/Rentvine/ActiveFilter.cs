namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents filter options for active status.
    /// </summary>
    public enum ActiveFilter
    {
        /// <summary>
        /// Include all records regardless of status.
        /// </summary>
        All = -1,
        /// <summary>
        /// Include only inactive records.
        /// </summary>
        No = 0,
        /// <summary>
        /// Include only active records.
        /// </summary>
        Yes = 1
    }
}
