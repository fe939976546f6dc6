/*
 * Template object kinds numbered 1 to 12. Lease is 2 here, unlike 4 in the other object-type
 * enums.
 */
namespace Alvinex.Core.Enums.Rentvine
{
    public enum TemplateObjectTypeID
    {
        Vendor = 1,
        Lease = 2,
        Portfolio = 3,
        Application = 4,
        WorkOrder = 5,
        Applicant = 6,
        Owner = 7,
        Tenant = 8,
        Association = 9,
        RentIncrease = 10,
        LeaseChargeNotification = 11,
        ScreeningProspect = 12
    }
}
