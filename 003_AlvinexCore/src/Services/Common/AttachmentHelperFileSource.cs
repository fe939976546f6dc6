namespace Alvinex.Core.Services.Common;
/// <summary>
/// Uploads is 0, so the default source is the uploads area.
/// </summary>
public enum AttachmentHelperFileSource
{
    Uploads = 0,
    Sending = 1,
    Working = 2,

    // The names the letter generators use for the same three areas: the uploaded attachment is
    // read from Uploads and copied to Working for a mailing.
    Default = Uploads,
    ShareData = Uploads,
    ACP = Uploads,
    NotCustom = Uploads,
    MailFuzeTransaction = Uploads,
    FuzeLettersAttachment = Uploads,
    WorkingFolder = Working
}
