namespace Alvinex.Core.Models.MailFuze;
/// <summary>
/// Members have implicit values from 0, so reordering them changes stored numbers.
/// </summary>
public enum LetterPartType
{
    AddressWizard,
    Custom,
    Fixed,
    RentManager,
    RentManagerCustomForm
}
