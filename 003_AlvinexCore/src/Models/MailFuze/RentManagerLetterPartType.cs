/*
 * Members take implicit values 0 to 3, so Customer is the default.
 */
namespace Alvinex.Core.Models.MailFuze;
public enum RentManagerLetterPartType
{
    Customer,
    Violation,
    AltPage,
    GeneralStepOne_App
}
