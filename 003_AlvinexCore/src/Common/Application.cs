namespace Alvinex.Core.Common;

/// <summary>
/// The service's applications. The member name is the [Key] of its row in the Application table.
/// </summary>
public enum Application
{
    MailFuze = 1,
    PopDoc = 2
}
