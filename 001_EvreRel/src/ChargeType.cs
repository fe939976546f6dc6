using System.Linq;

namespace EvreRel
{
    /// <summary>
    /// Override the IxbeTix ChargeType entity to add the ChargeTypeID field, which is not included in the RenriBex implementation.
    /// </summary>
    public class ChargeType : RenriBex.ChargeType
    {
        /// <summary>
        /// Gets or sets the unique identifier for the charge type.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the ChargeTypeID field.</remarks>
        public int ChargeTypeID { get; set; }
        /// <summary>
        /// Gets or sets the name associated with the object.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the Name field.</remarks>
        public string Name { get; set; }
        /// <summary>
        /// Gets or sets the default monetary amount used by this instance.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the DefaultAmount field.</remarks>
        public decimal DefaultAmount { get; set; }
        /// <summary>
        /// Gets or sets the description text.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the Description field.</remarks>
        public string Description { get; set; }
        /// <summary>
        /// Gets or sets the unique identifier for the general ledger account.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the GLAccountID field.</remarks>
        public int GLAccountID { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether the charge type is active.
        /// </summary>
        /// <remarks>This property is intended to be used when deserializing 
        /// a charge type from the Rent Manager API in order to include the IsActive field.</remarks>
        public bool IsActive { get; set; }
    }
}
