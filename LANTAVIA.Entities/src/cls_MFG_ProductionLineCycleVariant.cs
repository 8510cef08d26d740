using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Variant of a production line cycle (MFG_ProductionLineCycleVariant table).
    /// </summary>
    public class cls_MFG_ProductionLineCycleVariant
    {
        public long ID { get; set; }
        public long BOMID { get; set; }
        public int Position { get; set; }
        public long ProductID { get; set; }
        public long ProductLineCycleLineID { get; set; }
        public double Qty { get; set; }
    }
}
