// Stands in for iText 7 (iText.Kernel.Exceptions.BadPasswordException): what a PdfReader raises when pages of a PDF
// restricted by an owner password are copied without that password.
namespace iText.Kernel.Exceptions;

public class BadPasswordException : Exception
{
    public BadPasswordException(string message) : base(message)
    {
    }
}
