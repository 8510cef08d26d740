/*
 * Plain data holder for one product line of a customer order. Its batch allocations hang off
 * BatchDetailLines, which starts as an empty List so details can be added to a new line.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Product line of a customer order.
    /// </summary>
    public class cls_CustomerOrderLine
    {
        public long ID { get; set; }
        public List<cls_CustomerOrderBatchDetail> BatchDetailLines { get; set; } = new List<cls_CustomerOrderBatchDetail>();
        public long ChargingMethodID { get; set; }
        public long ChargingUOMID { get; set; }
        public string Comment { get; set; } = "";
        public string LineNumber { get; set; } = "";
        public long ProductID { get; set; }
        public long ProductUOMID { get; set; }
        /// <summary>
        /// These quantities are double here but decimal on cls_CustomerOrderBatchDetail, so
        /// totalling the details against a line needs a conversion.
        /// </summary>
        public double QtyOrdered { get; set; }
        public double QtyShipped { get; set; }
        public YesNoType ShortStockFlag { get; set; }
        public double SOHQtyAllocated { get; set; }
        public double SOHQuantity { get; set; }
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public long _ProductGroupID { get; set; }
    }
}
