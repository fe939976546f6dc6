using System.Linq;

namespace EvreRel
{
    /// <summary>
    /// Override the IxbeTix Invoice entity to add the UnitID field, which is not included in the RenriBex implementation.
    /// </summary>
    public class Invoice : RenriBex.Invoice
    {
        /// <summary>
        /// Gets or sets the unique identifier for the unit.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// an Invoice from the Rent Manager API in order to include the UnitID field.</remarks>
        public int UnitID { get; set; }
    }
}
