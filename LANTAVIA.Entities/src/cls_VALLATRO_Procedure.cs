/*
 * Holds a manufacturing procedure with its embedded formula and product-cost update object,
 * warehouses, hours, issue number, notes, audit fields and underscore-prefixed extras.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Manufacturing procedure (VALLATRO_Procedure table) with its formula.
    /// </summary>
    public class cls_VALLATRO_Procedure
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts as YesNoType.Yes, unlike the other YesNoType fields, which take the enum's
        /// default value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public YesNoType DefaultEntry { get; set; }
        public long FGWarehouseID { get; set; }
        /// <summary>
        /// A new empty formula by default; FormulaID is a separate field and is not synced with
        /// Formula.ID here.
        /// </summary>
        public cls_VALLATRO_Formula Formula { get; set; } = new cls_VALLATRO_Formula();
        public long FormulaID { get; set; }
        public double Hours { get; set; }
        public int IssueNo { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByID { get; set; }
        public string Notes { get; set; } = "";
        public double OverheadHours { get; set; }
        public cls_UpdateProductCost UpdateProductCost { get; set; } = new cls_UpdateProductCost();
        public long WarehouseID { get; set; }
        public bool _MakeOldInactive { get; set; }
        public double _OrigHours { get; set; }
        public long _OriginalID { get; set; }
        public int _OriginalIssueNo { get; set; }
        public double _OrigOverheadHours { get; set; }
        public bool _UsedInBatchCard { get; set; }
    }
}
