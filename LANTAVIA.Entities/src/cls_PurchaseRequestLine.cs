/*
 * Holds one purchase request line: the product and unit, requested and approved quantities with
 * their SOH figures, required and approval dates, line status, the purchase order it links to,
 * costs, tax and notes.
 */
using LANTAVIA;
using System;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseRequestLine
    {
        public long ID { get; set; }
        public long PurchaseRequestID { get; set; }
        public long WarehouseID { get; set; }
        public long ProductID { get; set; }
        public long ProductUOMID { get; set; }
        public double QtyRequested { get; set; }
        public double SOHQtyRequested { get; set; }
        public double QtyApproved { get; set; }
        public double SOHQtyApproved { get; set; }
        public string LineNumber { get; set; } = "";
        public DateTime RequiredDate { get; set; }
        public DateTime ApprovedDate { get; set; }
        public long ApprovedByID { get; set; }
        public long LineStatusID { get; set; }
        /// <summary>
        /// PurchaseOrderID is a plain long, so a new line holds 0 here until an order ID is
        /// assigned.
        /// </summary>
        public long PurchaseOrderID { get; set; }
        public string ProductDesc { get; set; } = "";
        public double UnitCost { get; set; }
        public double LineExtendedCost { get; set; }
        public long TaxID { get; set; }
        public double Tax { get; set; }
        public double LineTotal { get; set; }
        public String Notes { get; set; } = "";
        /// <summary>
        /// _IsDeleted has no initializer and starts false, like the purchase order line's flag of
        /// the same name.
        /// </summary>
        public bool _IsDeleted { get; set; }
    }
}
