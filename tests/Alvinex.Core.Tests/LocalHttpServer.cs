/*
 * Runs a loopback TCP listener on a port the operating system picks. It reads one HTTP/1.1 request
 * per connection and records the request's line and headers in Requests. It then writes back the
 * status and JSON body that the handler returns for that request's zero-based index. The
 * constructor starts listening before it launches the accept loop, so BaseUri can be used at once.
 * Dispose cancels the loop and stops the listener.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Alvinex.Core.Tests;

/// <summary>
/// A bare HTTP/1.1 listener on 127.0.0.1 for tests: each request's line and headers are kept
/// and answered by the given handler, one connection per request.
/// </summary>
public sealed class LocalHttpServer : IDisposable
{
    /// <summary>
    /// Port 0 lets the operating system choose a free port, and BaseUri reads that port back from
    /// LocalEndpoint after Start.
    /// </summary>
    private readonly TcpListener _listener = new(IPAddress.Loopback, 0);
    /// <summary>
    /// Receives the request's zero-based arrival index and its head text (request line plus
    /// headers), and returns the status code and response body.
    /// </summary>
    private readonly Func<int, string, (int Status, string Body)> _handler;
    private readonly CancellationTokenSource _stop = new();

    public LocalHttpServer(Func<int, string, (int Status, string Body)> handler)
    {
        _handler = handler;
        _listener.Start();
        // The loop runs in the background and is not awaited, so the constructor returns while the
        // loop waits for the first connection.
        _ = Task.Run(AcceptLoop);
    }

    public Uri BaseUri => new($"http://127.0.0.1:{((IPEndPoint)_listener.LocalEndpoint).Port}/");

    /// <summary>Request line and headers of each request, in arrival order.</summary>
    public List<string> Requests { get; } = new();

    private async Task AcceptLoop()
    {
        while (!_stop.IsCancellationRequested)
        {
            using var client = await _listener.AcceptTcpClientAsync(_stop.Token);
            using var stream = client.GetStream();
            var reader = new StreamReader(stream, Encoding.ASCII);
            var head = new StringBuilder();
            string? line;
            var length = 0;
            // Reads header lines until the blank line that ends the head, or the end of the
            // stream. Only Content-Length is interpreted: "Content-Length: 12" sets length to 12
            // once the first 15 characters are cut off.
            while (!string.IsNullOrEmpty(line = await reader.ReadLineAsync()))
            {
                head.AppendLine(line);
                if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                {
                    length = int.Parse(line[15..].Trim());
                }
            }
            var body = new char[length];
            // ReadAsync may return fewer characters than asked for, so the loop runs until the
            // whole body is consumed; the body is then not kept.
            for (var read = 0; read < length;)
            {
                read += await reader.ReadAsync(body, read, length - read);
            }

            int index;
            // Adding and reading the count under one lock keeps the handler's index equal to this
            // request's position in Requests.
            lock (Requests)
            {
                Requests.Add(head.ToString());
                index = Requests.Count - 1;
            }
            var (status, responseBody) = _handler(index, head.ToString());
            var bytes = Encoding.UTF8.GetBytes(responseBody);
            // Connection: close, together with the using declarations, makes each connection carry
            // exactly one request and one response.
            var responseHead = $"HTTP/1.1 {status} X\r\nContent-Type: application/json\r\nContent-Length: {bytes.Length}\r\nConnection: close\r\n\r\n";
            await stream.WriteAsync(Encoding.ASCII.GetBytes(responseHead));
            await stream.WriteAsync(bytes);
        }
    }

    public void Dispose()
    {
        _stop.Cancel();
        _listener.Stop();
    }
}
