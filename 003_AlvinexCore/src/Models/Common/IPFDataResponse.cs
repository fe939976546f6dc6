using Alvinex.Core.Models.RentManager;
using System;
using System.Data;

namespace Alvinex.Core.Models.Common
{
    /// <summary>
    /// Represents a generic response from the API, including metadata and data payload.
    /// </summary>
    public interface IPFDataResponse
    {
        /// <summary>
        /// Gets or sets the status code returned by the API.
        /// </summary>
        int ReturnCode { get; set; }

        /// <summary>
        /// Gets or sets the error message, if any.
        /// </summary>
        string? ErrorMessage { get; set; }

        /// <summary>
        /// Gets or sets the Click2Mail status.
        /// </summary>
        int Click2MailStatus { get; set; }

        /// <summary>
        /// Gets or sets the Click2Mail ID.
        /// </summary>
        int Click2MailID { get; set; }

        /// <summary>
        /// Gets or sets the HTTP status code returned by the API.
        /// </summary>
        System.Net.HttpStatusCode HttpStatus { get; set; }

        /// <summary>
        /// Gets or sets the response data as JSON string.
        /// </summary>
        string ReturnDataAsJSON { get; set; }

        /// <summary>
        /// Gets or sets the response data as XML string.
        /// </summary>
        string ReturnDataAsXML { get; set; }

        /// <summary>
        /// Gets or sets the response data as a DataTable.
        /// </summary>
        DataTable ReturnDataAsDataTable { get; set; }

        /// <summary>
        /// Gets or sets the response data as a string.
        /// </summary>
        string ReturnDataAsString { get; set; }

        /// <summary>
        /// Gets or sets the response data as an integer.
        /// </summary>
        int ReturnDataAsInteger { get; set; }

        /// <summary>
        /// Gets or sets the response data as a boolean.
        /// </summary>
        bool ReturnDataAsBoolean { get; set; }

        /// <summary>
        /// Gets or sets the response data as a decimal.
        /// </summary>
        decimal ReturnDataAsDecimal { get; set; }

        /// <summary>
        /// Gets or sets the response data as a GUID.
        /// </summary>
        Guid ReturnDataAsGuid { get; set; }

        /// <summary>
        /// Gets or sets the response data as a byte array.
        /// </summary>
        byte[] ReturnDataAsBytes { get; set; }

        /// <summary>
        /// Gets or sets the pagination information for the response.
        /// </summary>
        ILinkHeader? Pagination { get; set; }

        /// <summary>
        /// Processes the API response and sets properties accordingly.
        /// </summary>
        /// <param name="apiResponse">The API response to process.</param>
        /// <param name="usePaging">Whether to process paging information.</param>
        /// <returns>The return code.</returns>
        int ProcessRMAPIError(IRMAPIResponse apiResponse, bool usePaging = false);
    }

    /// <summary>
    /// Shape of an API error body; every text member may be null.
    /// </summary>
    public interface IRMAPIError
    {
        int ErrorCode { get; set; }
        string? DeveloperMessage { get; set; }
        string? UserMessage { get; set; }
        string? MoreInfoUri { get; set; }
        string? Exception { get; set; }
        string? Message { get; set; }
    }

    /// <summary>
    /// Raw API reply before it is mapped onto an IPFDataResponse by ProcessRMAPIError.
    /// </summary>
    public interface IRMAPIResponse
    {
        System.Net.HttpStatusCode HttpStatus { get; set; }
        string ReturnData { get; set; }
        /// <summary>
        /// Null when the reply carried no paging links.
        /// </summary>
        ILinkHeader? Pagination { get; set; }
    }
}
