/*
 * Charge choices; None is zero, so an unset value reads as None.
 */
namespace Alvinex.Core.Models.MailFuze;
public enum ChargeOwnerMethod
{
    None = 0,
    FixedAmount = 1,
    Cost = 2,
    CostAmountMarkup = 3,
    CostPercentMarkup = 4
}
