/*
 * One issue of a product routing. It carries its BOM object in BOMDetails next to the BOMID key
 * and its operations in OperationLines, plus the warehouses and work centre it uses.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Routing of a manufactured product (MFG_RoutingDetail table) with its operations and BOM.
    /// </summary>
    public class cls_MFG_RoutingDetail
    {
        public long ID { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public decimal BatchSize { get; set; }
        /// <summary>
        /// BOMDetails starts as a new empty BOM object, so it is never null on a fresh instance
        /// even while BOMID is 0.
        /// </summary>
        public cls_MFG_BOM BOMDetails { get; set; } = new cls_MFG_BOM();
        public long BOMID { get; set; }
        public decimal BudgetAmount { get; set; }
        public decimal BudgetHours { get; set; }
        public YesNoType CreditFinishedGoods { get; set; }
        public YesNoType DebitMaterial { get; set; }
        public YesNoType DefaultEntry { get; set; }
        public long FGWarehouseID { get; set; }
        public int IssueNo { get; set; }
        public DateTime LastUpdated { get; set; }
        public string Notes { get; set; } = "";
        public cls_MFG_RoutingOperation[] OperationLines { get; set; } = Array.Empty<cls_MFG_RoutingOperation>();
        public long WarehouseID { get; set; }
        public long WorkCentreID { get; set; }
        /// <summary>
        /// The underscore members hold a prior ID, a prior issue number and two flags beside the
        /// stored fields; this class sets none of them.
        /// </summary>
        public bool _MakeOldInactive { get; set; }
        public long _OriginalID { get; set; }
        public int _OriginalIssueNo { get; set; }
        public bool _UsedInJob { get; set; }
    }
}
