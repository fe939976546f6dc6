/*
 * Holds a blob download result (existence flag, metadata, content stream) and owns the stream, so
 * disposing the response closes it, with a finalizer as fallback.
 */
namespace Alvinex.Core.BlobStorage;

public class DownloadBlobResponse(bool exists, string name, Stream content, string contentType, long contentLength) : IDisposable
{
    private bool disposed;

    public DownloadBlobResponse(bool exists, string name, Stream content, string contentType)
        : this(exists, name, content, contentType, 0) { }
    
    /// <summary>
    /// Not-found form: Content is null and the other values are empty or zero, so Dispose must
    /// null-check Content.
    /// </summary>
    public DownloadBlobResponse(bool exists)
        : this(exists, string.Empty, null!, string.Empty, 0) { }

    ~DownloadBlobResponse()
    {
        // Passes false so the finalizer leaves the managed stream alone.
        Dispose(false);
    }

    public bool Exists { get; } = exists;
    public string Name { get;  } = name;
    public Stream Content { get; } = content;
    public string ContentType { get; } = contentType;
    public long ContentLength { get; } = contentLength;

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
        // Repeated Dispose calls return here and never touch Content twice.
        if (disposed)
        {
            return;
        }
        
        if (disposing && Content != null)
        {
            if (Content.CanRead)
            {
                Content.Close();
            }
            Content.Dispose();
        }

        disposed = true;
    }
}
