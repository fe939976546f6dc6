namespace Alvinex.Core.Models.MailFuze;

/// <summary>
/// The pages of one recipient's letter inside a combined file, first and last page counted from 1.
/// </summary>
public class LetterPageRange
{
    public int RecipientId { get; set; }
    public int StartPage { get; set; }
    public int EndPage { get; set; }
}
