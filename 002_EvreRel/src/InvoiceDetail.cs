/*
 * Adds a unit identifier to each RenriBex invoice detail line.
 */
namespace EvreRel
{
    public class InvoiceDetail : RenriBex.InvoiceDetail
    {
        public int UnitID { get; set; }
    }
}
