/*
 * The only member, Multi, is zero, so an unset value reads as Multi.
 */
namespace Alvinex.Core.Models.MailFuze;
public enum LetterOptions
{
    Multi = 0,
}
