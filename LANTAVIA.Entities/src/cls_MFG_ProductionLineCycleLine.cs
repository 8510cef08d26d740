/*
 * One position in a production line cycle, linked up by ProductLineCycleID and down to its
 * variants in a list that starts empty rather than null.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Line of a production line cycle (MFG_ProductionLineCycleLines table).
    /// </summary>
    public class cls_MFG_ProductionLineCycleLine
    {
        public long ID { get; set; }
        public int Position { get; set; }
        public long ProductGroupID { get; set; }
        public List<cls_MFG_ProductionLineCycleVariant> ProductionLineCycleVariants { get; set; } = new List<cls_MFG_ProductionLineCycleVariant>();
        public long ProductionLineID { get; set; }
        public long ProductLineCycleID { get; set; }
        /// <summary>
        /// Qty is double, as it is on each variant.
        /// </summary>
        public double Qty { get; set; }
    }
}
