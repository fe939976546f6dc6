namespace Alvinex.Core.Models.RentManager
{
    /// <summary>
    /// Represents the link header returned by the Rent Manager API for pagination.
    /// </summary>
    public interface ILinkHeader
    {
        /// <summary>
        /// Each link is null when the API omits it.
        /// </summary>
        string? FirstLink { get; set; }
        string? PrevLink { get; set; }
        string? NextLink { get; set; }
        string? LastLink { get; set; }
        /// <summary>
        /// Total count across all pages, not the size of the current page.
        /// </summary>
        int TotalRecords { get; set; }
    }
}
