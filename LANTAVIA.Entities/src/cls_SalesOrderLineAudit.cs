/*
 * Records one change to a sales order line, keeping before and after values side by side for
 * price, ordered quantity, unit of measure ID and discount percentage, together with the change
 * date and the user.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SalesOrderLineAudit] table.
    /// </summary>
    public class cls_SalesOrderLineAudit
    {
        public long ID { get; set; }
        public long OrderLineID { get; set; }
        public DateTime DateChange { get; set; }
        public decimal PreviousPrice { get; set; }
        public decimal NewPrice { get; set; }
        public double PreviousOrdered { get; set; }
        public double OrderedQty { get; set; }
        public long PrevUOMID { get; set; }
        public long UOMID { get; set; }
        public decimal PrevDiscountPrec { get; set; }
        public decimal DiscountPerc { get; set; }
        public long UserID { get; set; }
    }
}
