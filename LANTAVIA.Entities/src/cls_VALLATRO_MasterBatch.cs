/*
 * Holds a master batch: its number, product, formula, procedure, quantity and unit, schedule
 * dates, status and audit fields, the batch cards in BatchLines, and underscore-prefixed extras
 * about child cards, level, forecast and the top-most master batch.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Master batch (VALLATRO_MasterBatch table) with its batch cards.
    /// </summary>
    public class cls_VALLATRO_MasterBatch
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts as an empty array rather than null; an array's length is fixed, so adding a card
        /// means assigning a new array.
        /// </summary>
        public cls_VALLATRO_BatchCard[] BatchLines { get; set; } = Array.Empty<cls_VALLATRO_BatchCard>();
        public string BatchNumber { get; set; } = "";
        public YesNoType DoNotSchedule { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long FMWorkCentreID { get; set; }
        public long FormulaID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public string Notes { get; set; } = "";
        public long ProcedureID { get; set; }
        public long ProductID { get; set; }
        public decimal Quantity { get; set; }
        public long SalesOrderLineID { get; set; }
        public DateTime ScheduleDueDate { get; set; }
        public DateTime ScheduleStartDate { get; set; }
        public long StatusID { get; set; }
        public long TopMostMasterBatchID { get; set; }
        public long UOMID { get; set; }
        /// <summary>
        /// Child batch card IDs are kept as one string here, not as a list of numbers.
        /// </summary>
        public string _ChildBatchCardIDs { get; set; } = "";
        public bool _ChildHasAnyCompletions { get; set; }
        public bool _ChildIsNotScheduled { get; set; }
        public int _ChildLevel { get; set; }
        public bool _HasChildren { get; set; }
        public bool _IsForecast { get; set; }
        public bool _MasterBatchLineNotScheduled { get; set; }
        public string _OrigNotes { get; set; } = "";
        /// <summary>
        /// A separate copy beside Quantity, as _OrigNotes is beside Notes; nothing here keeps
        /// either pair in step.
        /// </summary>
        public decimal _OrigQuantity { get; set; }
        public long _ParentBatchCardID { get; set; }
        public string _TopBatchNumber { get; set; } = "";
        public string _TopMostMasterBatchNumber { get; set; } = "";
    }
}
