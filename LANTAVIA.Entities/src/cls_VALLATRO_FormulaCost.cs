using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Cost of a formula (VALLATRO_FormulaCost table).
    /// </summary>
    public class cls_VALLATRO_FormulaCost
    {
        public long ID { get; set; }
        public long CostID { get; set; }
        public double CostValue { get; set; }
        public long FormulaID { get; set; }
        public long ParentProductID { get; set; }
    }
}
