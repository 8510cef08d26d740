/*
 * One revision of a production line cycle. Its lines hang in ProductionLineCycleLines, and each
 * line holds its own variants.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Production line cycle (MFG_ProductionLineCycle table).
    /// </summary>
    public class cls_MFG_ProductionLineCycle
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts active rather than at YesNoType's zero value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public List<cls_MFG_ProductionLineCycleLine> ProductionLineCycleLines { get; set; } = new List<cls_MFG_ProductionLineCycleLine>();
        public long ProductLineID { get; set; }
        public int Revision { get; set; }
    }
}
