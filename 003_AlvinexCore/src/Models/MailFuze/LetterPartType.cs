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
    RentManagerCustomForm,
    RentManagerStatement,
    MergeFile,
    ManageAmerica,
    Rentvine,

    // The names the older generators and Mail use for the same parts.
    Letter = RentManager,
    FullLetter = RentManager,
    Statement = RentManagerStatement,
    FixedLetter = Fixed,
    FixedFile = Fixed,
    OtherLetters = AddressWizard
}
