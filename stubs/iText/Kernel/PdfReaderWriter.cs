// Stands in for iText 7 (iText.Kernel.Pdf.PdfReader / PdfWriter). The reader takes the bytes of a PDF,
// the writer is where PdfDocument.Close saves the PDFsharp document.
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

namespace iText.Kernel.Pdf;

/// <summary>The source of a PDF. It reads the bytes at once and leaves the caller's stream open.</summary>
public class PdfReader : IDisposable
{
    internal readonly byte[] Bytes;
    private bool _unethicalReading;
    private bool? _ownerPasswordRequired;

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

    /// <summary>Lets pages be copied out of a PDF whose owner password was not given.</summary>
    public PdfReader SetUnethicalReading(bool unethicalReading)
    {
        _unethicalReading = unethicalReading;
        return this;
    }

    /// <summary>
    /// False for a PDF restricted by an owner password (read here with the empty user password) unless unethical
    /// reading is on. PDFsharp asks for a password to open such a PDF for change, and only then.
    /// </summary>
    public bool IsOpenedWithFullPermission()
    {
        if (_unethicalReading) return true;
        if (_ownerPasswordRequired == null)
        {
            bool asked = false;
            using var doc = Sharp.IO.PdfReader.Open(new MemoryStream(Bytes, false), PdfDocumentOpenMode.Modify, args => { asked = true; args.Abort = true; });
            _ownerPasswordRequired = asked;
        }
        return !_ownerPasswordRequired.Value;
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
