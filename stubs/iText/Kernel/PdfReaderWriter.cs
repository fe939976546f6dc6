// Stands in for iText 7 (iText.Kernel.Pdf.PdfReader / PdfWriter). The reader takes the bytes of a PDF,
// the writer is where PdfDocument.Close saves the PDFsharp document.
namespace iText.Kernel.Pdf;

/// <summary>The source of a PDF. It reads the bytes at once and leaves the caller's stream open.</summary>
public class PdfReader : IDisposable
{
    internal readonly byte[] Bytes;

    public PdfReader(Stream stream)
    {
        using var copy = new MemoryStream();
        stream.CopyTo(copy);
        Bytes = copy.ToArray();
    }

    public PdfReader(string filename)
    {
        Bytes = File.ReadAllBytes(filename);
    }

    internal void Close()
    {
    }

    public void Dispose() => Close();
}

/// <summary>Where a document is written when it closes.</summary>
public class PdfWriter : IDisposable
{
    internal readonly Stream Stream;
    private bool _closeStream = true;
    private bool _closed;

    public PdfWriter(Stream stream)
    {
        Stream = stream ?? throw new ArgumentNullException(nameof(stream));
    }

    /// <summary>Creates (or empties) the file at once.</summary>
    public PdfWriter(string filename) : this(new FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.Read))
    {
    }

    /// <summary>Whether Close also closes the stream (the default).</summary>
    public void SetCloseStream(bool closeStream) => _closeStream = closeStream;

    /// <summary>Accepted for the caller's sake; PDFsharp already writes a shared resource once per source document.</summary>
    public PdfWriter SetSmartMode(bool smartMode) => this;

    public Task FlushAsync() => Stream.CanWrite ? Stream.FlushAsync() : Task.CompletedTask;

    public virtual void Close()
    {
        if (_closed) return;
        _closed = true;
        if (Stream.CanWrite) Stream.Flush();
        if (_closeStream) Stream.Dispose();
    }

    public void Dispose() => Close();
}
