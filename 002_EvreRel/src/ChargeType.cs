using RenriBex;

namespace EvreRel
{
    /// <summary>
    /// Extends RenriBex.ChargeType with local fields such as the default amount and GL
    /// account link.
    /// </summary>
    public class ChargeType : RenriBex.ChargeType
    {
        public int ChargeTypeID { get; set; }
        public string Name { get; set; }
        public decimal DefaultAmount { get; set; }
        public string Description { get; set; }
        public int GLAccountID { get; set; }
        public bool IsActive { get; set; }
    }
}
