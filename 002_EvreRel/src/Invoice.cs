/*
 * Adds a unit identifier to the RenriBex invoice type.
 */
namespace EvreRel
{
    public class Invoice : RenriBex.Invoice
    {
        public int UnitID { get; set; }
    }
}
