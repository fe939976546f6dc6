/*
 * Holds the retry count read by ExponentialWait, defaulting to five retries.
 */
namespace Alvinex.Core.ResilientApi.RetryStrategy;
public class RetryStrategyOptions
{
    public int Retries { get; set; } = 5;
}
