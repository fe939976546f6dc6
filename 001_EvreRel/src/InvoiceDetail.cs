using System.Linq;

namespace EvreRel
{
    /// <summary>
    /// Override the IxbeTix InvoiceDetail entity to add the UnitID field, which is not included in the RenriBex implementation.
    /// </summary>
    public class InvoiceDetail : RenriBex.InvoiceDetail
    {
        /// <summary>
        /// Gets or sets the unique identifier for the unit.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// an Invoice Detail from the Rent Manager API in order to include the UnitID field.</remarks>
        public int UnitID { get; set; }
    }
}
