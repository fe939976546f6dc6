using Alvinex.Core.Enums.Rentvine;

namespace Alvinex.Core.Models.Common
{
    /// <summary>
    /// Represents an error returned by the Rent Manager API.
    /// </summary>
    public class CoreRMAPIError : IRMAPIError
    {
        /// <summary>
        /// Field set matching IRMAPIError; all text fields are nullable since an API error may omit
        /// any of them.
        /// </summary>
        public int ErrorCode { get; set; }
        public string? DeveloperMessage { get; set; }
        public string? UserMessage { get; set; }
        public string? MoreInfoUri { get; set; }
        public string? Exception { get; set; }
        public string? Message { get; set; }
    }
}
