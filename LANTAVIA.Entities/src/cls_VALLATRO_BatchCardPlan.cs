/*
 * Holds one planned slot of a batch card: its date, duration, quantity, shift, warehouse and work
 * centre, plus extra product, formula and status IDs, and it can copy itself.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Planned slot of a batch card on a work centre (VALLATRO_BatchCardPlan table).
    /// </summary>
    public class cls_VALLATRO_BatchCardPlan
    {
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public DateTime BatchDateTime { get; set; }
        public long BatchPlanHeaderID { get; set; }
        public int DependencyDepth { get; set; }
        /// <summary>
        /// DurationHours and Quantity are decimal, while _CompletedQty is double.
        /// </summary>
        public decimal DurationHours { get; set; }
        public decimal Quantity { get; set; }
        public long ShiftID { get; set; }
        public DateTime ShiftStartDate { get; set; }
        public long TopMostMasterBatchID { get; set; }
        public long UOMID { get; set; }
        public long WarehouseID { get; set; }
        public long WorkCentreID { get; set; }
        public double _CompletedQty { get; set; }
        public long _FMWorkCentreID { get; set; }
        public long _FormulaID { get; set; }
        public long _ProductID { get; set; }
        public long _StatusID { get; set; }

        /// <summary>
        /// Returns a shallow copy; every member is a value type, so the copy shares no mutable
        /// state with the original.
        /// </summary>
        public cls_VALLATRO_BatchCardPlan Clone()
        {
            return (cls_VALLATRO_BatchCardPlan)this.MemberwiseClone();
        }
    }
}
