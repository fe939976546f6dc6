namespace Alvinex.Core.Services.Common;
/// <summary>
/// Uploads is 0, so the default source is the uploads area.
/// </summary>
public enum AttachmentHelperFileSource
{
    Uploads = 0,
    Sending = 1,
    Working = 2
}
