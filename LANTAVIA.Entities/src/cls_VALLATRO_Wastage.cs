using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Wastage of a formula line for a finished product.
    /// </summary>
    public class cls_VALLATRO_Wastage
    {
        public long FinishedProductID { get; set; }
        public long FormulaID { get; set; }
        public long FormulaLineID { get; set; }
        public long ProductID { get; set; }
        public double TargetAmount { get; set; }
        public long TargetUOMID { get; set; }
        public decimal Wastage { get; set; }
    }
}
