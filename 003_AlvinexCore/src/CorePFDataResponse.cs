/*
 * Holds the outcome of an API call in one object. ProcessRMAPIError copies the status, raw body
 * and paging header from an IRMAPIResponse and maps the HTTP status to ReturnCode and
 * ErrorMessage. CreateDatatableFromResponse then turns that body into an ID/name DataTable, but
 * only when ReturnCode is 0. The generic subclass adds a typed result list.
 */
using Alvinex.Core.Models.Common;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;

//GENERIC CLASS
public class CorePFDataResponse<T> : CorePFDataResponse
{
    public List<T> ValueList { get; set; }
    /// <summary>
    /// Returns a new empty list when ValueList is null without storing it, so items added to the
    /// result do not reach ValueList.
    /// </summary>
    public List<T> ValueListOrEmpty()
    {
        return ValueList ?? new List<T>();
    }
}

public class CorePFDataResponse : IPFDataResponse
{
    public int Click2MailStatus { get; set; }
    public int Click2MailID { get; set; }
    public System.Net.HttpStatusCode HttpStatus { get; set; }
    public string ReturnDataAsJSON { get; set; }
    public string ReturnDataAsXML { get; set; }
    public DataTable ReturnDataAsDataTable { get; set; }
    public string ReturnDataAsString { get; set; }
    public int ReturnDataAsInteger { get; set; }
    public bool ReturnDataAsBoolean { get; set; }
    public decimal ReturnDataAsDecimal { get; set; }
    public Guid ReturnDataAsGuid { get; set; }
    public byte[] ReturnDataAsBytes { get; set; }
    public Alvinex.Core.Models.RentManager.ILinkHeader Pagination { get; set; }

    /// <summary>
    /// Always returns 0; the outcome is in ReturnCode: 0 for 200, 201 and 204 and for 206 when
    /// usePaging is true, -1 for 206 otherwise, -3 for 401 and -2 for every other status.
    /// </summary>
    public int ProcessRMAPIError(IRMAPIResponse apiResponse, bool usePaging = false)
    {
        IRMAPIError resultError = null;

        HttpStatus = (System.Net.HttpStatusCode)(int)apiResponse.HttpStatus;
        ReturnDataAsJSON = apiResponse.ReturnData;
        Pagination = apiResponse.Pagination;

        switch (apiResponse.HttpStatus)
        {
            case System.Net.HttpStatusCode.OK:
            case System.Net.HttpStatusCode.Created:
            case System.Net.HttpStatusCode.NoContent:
                ReturnCode = 0;
                ErrorMessage = "";
                break;

            // 206 counts as success only when the caller asked for paging; otherwise the body is
            // read as an error.
            case System.Net.HttpStatusCode.PartialContent:
                if (usePaging)
                {
                    ReturnCode = 0;
                    ErrorMessage = "";
                }
                else
                {
                    //Try and parse the returned message into the Error class.
                    try
                    {
                        // Any parse failure, a null body included, leaves resultError null and
                        // falls back to the status-only message.
                        resultError = JsonConvert.DeserializeObject<CoreRMAPIError>(apiResponse.ReturnData);
                    }
                    catch
                    {
                        resultError = null;
                    }

                    ReturnCode = -1;

                    //If the error was an actual formed error, concatenate out the messages into error message
                    if (resultError != null)
                    {
                        ErrorMessage = "HTTP Status: " + apiResponse.HttpStatus.ToString() + Environment.NewLine +
                                       "Error Code: " + resultError.ErrorCode.ToString() + Environment.NewLine +
                                       "Developer Message: " + resultError.DeveloperMessage + Environment.NewLine +
                                       "Exception: " + resultError.Exception + Environment.NewLine +
                                       "MoreInfoUri: " + resultError.MoreInfoUri + Environment.NewLine +
                                       "User Message: " + resultError.UserMessage + Environment.NewLine +
                                       "Message: " + resultError.Message;
                    }

                    //No formed error, just feed out that there was an error.
                    else
                    {
                        ErrorMessage = "HTTP Status: " + apiResponse.HttpStatus.ToString();
                    }
                }
                break;

            case System.Net.HttpStatusCode.Unauthorized:
                ReturnCode = -3;
                // The raw body becomes the message without parsing, so it may be null or empty.
                ErrorMessage = apiResponse.ReturnData;
                break;

            // Example: a 404 whose body is the plain text not found fails to parse, so
            // ErrorMessage becomes HTTP Status: NotFound; Message: not found.
            default:
                //Try and parse the returned message into the Error class.
                try
                {
                    if (apiResponse.ReturnData != null)
                    {
                        resultError = JsonConvert.DeserializeObject<CoreRMAPIError>(apiResponse.ReturnData);
                    }
                }
                catch
                {
                    resultError = null;
                }

                ReturnCode = -2;

                //If the error was an actual formed error, concatenate out the messages into error message
                if (resultError != null)
                {
                    ErrorMessage = "HTTP Status: " + apiResponse.HttpStatus.ToString() + Environment.NewLine +
                                   "Error Code: " + resultError.ErrorCode.ToString() + Environment.NewLine +
                                   "Developer Message: " + resultError.DeveloperMessage + Environment.NewLine +
                                   "Exception: " + resultError.Exception + Environment.NewLine +
                                   "MoreInfoUri: " + resultError.MoreInfoUri + Environment.NewLine +
                                   "User Message: " + resultError.UserMessage + Environment.NewLine +
                                   "Message: " + resultError.Message;
                }

                //No formed error, just feed out that there was an error.
                else if (String.IsNullOrEmpty(apiResponse.ReturnData))
                {
                    ErrorMessage = "HTTP Status: " + apiResponse.HttpStatus.ToString();
                }
                else
                {
                    ErrorMessage = "HTTP Status: " + apiResponse.HttpStatus.ToString() + "; Message: " + apiResponse.ReturnData;
                }

                break;
        }

        return 0;
    }

    /// <summary>
    /// Builds an int ID column and a string name column from a flat JSON object of ID keys and name
    /// values; returns the table with no rows when ReturnCode is not 0 or there is no JSON.
    /// </summary>
    public DataTable CreateDatatableFromResponse(string IDColumn, string NameColumn, string SortColumn = "", bool IncludeNotSet = false)
    {
        DataTable dtStatus = new DataTable();
        dtStatus.Columns.Add(IDColumn, typeof(int));
        dtStatus.Columns.Add(NameColumn, typeof(string));

        DataTable dtResult;

        if (ReturnCode == 0 && !String.IsNullOrEmpty(ReturnDataAsJSON))
        {
            DataRow nrow;
            // Each key goes into the int ID column, so keys must convert to integers, e.g.
            // {"1":"Active","2":"NotSet"}.
            foreach (var Item in JObject.Parse(ReturnDataAsJSON))
            {
                // Keeps a pair when its value is not NotSet or IncludeNotSet is true; for the
                // example above with IncludeNotSet false, only 1/Active is added.
                if (!Operators.ConditionalCompareObjectEqual(Item.Value, "NotSet", false) | IncludeNotSet)
                {
                    nrow = dtStatus.NewRow();
                    nrow[IDColumn] = Item.Key;
                    nrow[NameColumn] = Item.Value;
                    dtStatus.Rows.Add(nrow);
                }
            }
        }

        if (SortColumn.Length > 0)
        {
            // SortColumn is a DataView sort expression such as a column name with optional ASC or
            // DESC; ToTable copies the rows into a new table in that order.
            dtResult = new DataView(dtStatus) { Sort = SortColumn }.ToTable();
        }
        else
        {
            dtResult = dtStatus;
        }

        return dtResult;
    }

    /// <summary>
    /// These defaults hold until ProcessRMAPIError runs, so a fresh response reads as failed and
    /// CreateDatatableFromResponse returns no rows.
    /// </summary>
    public int ReturnCode { get; set; } = -1;
    public string ErrorMessage { get; set; } = "Unknown Error";
}
