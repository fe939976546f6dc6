/*
 * Registers named HttpClients whose sends pass through a Polly retry pipeline and logs each retry.
 * AddResilientHttpClient sets the base address and the overall timeout, then calls
 * AddResilienceHandlers. That attaches a handler named default, which retries the listed transient
 * status codes, HttpRequestException and TimeoutRejectedException up to five times. OnRetryDefault
 * runs on each retry: it resolves a logger from the handler's service provider and writes the
 * method, URL, body excerpt and status, or else the exception message.
 */
using System.Net;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Http.Resilience;
using Microsoft.Extensions.Logging;
using Polly;
using Polly.Retry;
using Polly.Timeout;

namespace Alvinex.Core.ResilientApi;

public static class ResilientHttpClientExtensions
{
    /// <summary>
    /// Retryable HTTP Status-Codes.
    /// </summary>
    private static readonly HttpStatusCode[] _httpStatusCodesWorthRetrying = new[]
    {
        HttpStatusCode.RequestTimeout, // 408
        HttpStatusCode.InternalServerError, // 500
        HttpStatusCode.BadGateway, // 502
        HttpStatusCode.ServiceUnavailable, // 503
        HttpStatusCode.GatewayTimeout // 504
    };

    /// <summary>
    /// An empty or null baseUrl leaves BaseAddress unset, so requests must then use absolute URIs.
    /// </summary>
    public static IHttpClientBuilder AddResilientHttpClient(this IServiceCollection services, string name, string? baseUrl = null, TimeSpan? requestTimeOut = null)
    {
        return services.AddHttpClient(name, (client) =>
        {
            if (!string.IsNullOrEmpty(baseUrl))
            {
                client.BaseAddress = new Uri(baseUrl);
            }
            
            // Without a value the timeout is 180 s; HttpClient.Timeout spans the whole send, so it
            // also bounds all retries together.
            requestTimeOut ??= TimeSpan.FromSeconds(180);
            client.Timeout = requestTimeOut.Value;
        }).AddResilienceHandlers(name);
    }
    

    public static IHttpClientBuilder AddResilienceHandlers(this IHttpClientBuilder builder, string httpClientName)
    {
        builder.AddResilienceHandler("default", (builder, context) =>
        {
            // Allows up to five retries after the first try, with delays near 1, 2, 4, 8 and 16 s,
            // varied by jitter.
            builder.AddRetry(new RetryStrategyOptions<HttpResponseMessage>
            {
                ShouldHandle = new PredicateBuilder<HttpResponseMessage>()
                    .HandleResult(response => _httpStatusCodesWorthRetrying.Contains(response.StatusCode))
                    .Handle<HttpRequestException>()
                    .Handle<TimeoutRejectedException>(),
                BackoffType = DelayBackoffType.Exponential,
                UseJitter = true,
                MaxRetryAttempts = 5,
                Delay = TimeSpan.FromSeconds(1),
                OnRetry = args => OnRetryDefault(args, context, httpClientName)
            });
        });
        return builder;
    }
    private static readonly ResiliencePropertyKey<int> AttemptKey = new ResiliencePropertyKey<int>("RetryAttempt");
    private static ValueTask OnRetryDefault(OnRetryArguments<HttpResponseMessage> args, ResilienceHandlerContext context, string httpClientName)
    {
        // The logger category is the client name, and it is resolved anew on every retry.
        var logger = context.ServiceProvider.GetRequiredService<ILoggerFactory>().CreateLogger(httpClientName);
        // Keeps the latest attempt number in the pipeline context under the RetryAttempt key,
        // overwritten on each retry.
        args.Context.Properties.Set(AttemptKey, args.AttemptNumber);
        if (args.Outcome.Result is { } result)
        {
            var request = result?.RequestMessage;
            var url = request?.RequestUri?.ToString();
            var method = request?.Method.Method;

            string? bodyExcerpt = null;
            if (request?.Content is not null)
            {
                // No async syntax here are are in a sync pipeline. 
                var raw = request.Content.ReadAsStringAsync().GetAwaiter().GetResult();
                // Bodies over 500 characters are cut: an 800-character body logs its first 500
                // characters plus the marker.
                bodyExcerpt = raw.Length > 500 ? raw[..500] + " …[truncated by Alvinex logs]" : raw;
            }

            logger.LogWarning(
                "Retry {Attempt} after {Delay} on {Method} {Url} with body: {Body}. Status: {StatusCode}",
                args.AttemptNumber,
                args.RetryDelay,
                method,
                url,
                bodyExcerpt ?? "<no body>",
                result.StatusCode);
        }
        else if (args.Outcome.Exception is { } exception)
        {
            // The exception branch logs only the message, not the stack trace.
            logger.LogWarning(
                "Retry {Attempt} after {Delay} due to exception: {Exception}",
                args.AttemptNumber,
                args.RetryDelay,
                exception.Message);
        }
        
        return ValueTask.CompletedTask;
    }
}
