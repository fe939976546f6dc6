namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents the head (parent) response. This is used strictly when a letter batch is large, and some of
/// the estimates come back with Duplicate recipients. In cases like this, we will batch the estimates, then
/// take the message and create the head (this class) and the individual estimates. This also assumes that
/// every letter template is the same, in which case, we're not allowing for multiple letter estimates in 
/// a single super-large batch.
/// </summary>
public class EstimateResponseHead : EstimateResponse
{
    /// <summary>
    /// A list of estimates that were created during the loop to estimate batches.
    /// </summary>
    public IList<EstimateResponse> BatchEstimates { get; set; } = new List<EstimateResponse>();
}
