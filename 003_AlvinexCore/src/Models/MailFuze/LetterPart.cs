using Alvinex.Core.Models.AddressWizard;

namespace Alvinex.Core.Models.MailFuze;

/// <summary>
/// One part of a multi-part letter: which kind it is and what that kind needs (a Rent Manager
/// letter or statement template and its options, a fixed file, an Address Wizard file).
/// </summary>
public class LetterPart
{
    public LetterPartType Type { get; set; }

    /// <summary>
    /// The part takes each recipient's current stage template instead of LetterTemplate.
    /// </summary>
    public bool IsCurrentStageLetter { get; set; }

    public int LetterTemplate { get; set; }

    public DateTime StartDate { get; set; }
    public DateTime EndDate { get; set; }
    public string Comment { get; set; } = string.Empty;
    public bool ShowUnpostedPerDayLateFeesToDay { get; set; }
    public bool ShowDailyInterestLoans { get; set; }
    public bool ShowMeterReadingsAndUsage { get; set; }
    public bool ShowCalculationDetailsMUPlus { get; set; }

    public Guid FixedFileId { get; set; }
    public bool IsMergeFile { get; set; }
    public AddressWizardPageOption AddressWizardPageOption { get; set; }
}
