/*
 * Builds Polly retry options for HTTP responses and exposes them through Instance. Any non-success
 * status, HttpRequestException or TimeoutRejectedException triggers a retry. The retry count comes
 * from RetryStrategyOptions.Retries, delays are exponential and jittered starting at 1 s, and each
 * retry is logged at error level.
 */
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.Options;
using Polly;
using Polly.Retry;
using Polly.Timeout;
using System.Net.Http;

namespace Alvinex.Core.ResilientApi.RetryStrategy;

public class ExponentialWait
{
    private readonly ILogger _logger;
    private readonly RetryStrategyOptions<HttpResponseMessage> _strategy; 

    public ExponentialWait(ILogger logger, IOptions<RetryStrategyOptions> options)
    {
        // A null logger falls back to a no-op logger.
        _logger = logger ?? NullLogger.Instance;
        // Unlike the status list in ResilientHttpClientExtensions, this also retries 4xx responses
        // such as 404.
        _strategy = new RetryStrategyOptions<HttpResponseMessage>()
        {
            ShouldHandle = new PredicateBuilder<HttpResponseMessage>()
                .HandleResult(response => !response.IsSuccessStatusCode)
                .Handle<HttpRequestException>()
                .Handle<TimeoutRejectedException>(),
            BackoffType = DelayBackoffType.Exponential,
            UseJitter = true,
            MaxRetryAttempts = options.Value.Retries,
            Delay = TimeSpan.FromSeconds(1),
            OnRetry = async args =>
            {
                _logger.LogError(args.Outcome.Exception,
                    "GetRentManagerData Retry {AttemptNumber} after {Duration} seconds due to {Message}. See exception for more and next information log for additional details.",
                    args.AttemptNumber, args.Duration, args.Outcome.Exception?.Message);
            }
        };
    }
    public RetryStrategyOptions<HttpResponseMessage> Instance => _strategy;
}
