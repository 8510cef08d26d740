/*
 * One scheduled production run for a product and BOM on a production line, tied to a sales order
 * and a cycle variant, with its online and offline dates.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Scheduled production run (MFG_ProductionSchedule table).
    /// </summary>
    public class cls_MFG_ProductionSchedule
    {
        public long ID { get; set; }
        public int AssemblyOrder { get; set; }
        public long BOMID { get; set; }
        /// <summary>
        /// IsCancelled and IsRecalculateDates start at YesNoType's zero member until set.
        /// </summary>
        public YesNoType IsCancelled { get; set; }
        public YesNoType IsRecalculateDates { get; set; }
        public DateTime OffLineDate { get; set; }
        public DateTime OnLineDate { get; set; }
        /// <summary>
        /// OnLineSequence is a separate int from AssemblyOrder, and nothing here ties the two
        /// together.
        /// </summary>
        public int OnLineSequence { get; set; }
        public long ProductID { get; set; }
        public long ProductionLineCycleVariantID { get; set; }
        public long ProductionLineID { get; set; }
        public string RunNumber { get; set; } = "";
        public long SalesOrderID { get; set; }
        public DateTime ScheduleDate { get; set; }
        public long StatusID { get; set; }
        public string VIN { get; set; } = "";
    }
}
