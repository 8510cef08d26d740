/*
 * Plain data holder for one batch or bin allocation under a customer order line, with no logic.
 * The quantities mix types: QtyOrdered, QtyShipped, SOHQtyOrdered and SOHQtyShipped are decimal,
 * while QtyPicked, SOHQtyAllocated and the pick-UOM quantities are double. Comparing ordered
 * against picked amounts therefore needs a conversion between the two types.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Batch/bin allocation of a customer order line (CustomerOrderBatchDetail table).
    /// </summary>
    public class cls_CustomerOrderBatchDetail
    {
        public long ID { get; set; }
        public double ChargeQuantity { get; set; }
        public long ChargingUOMID { get; set; }
        public long CustomerOrderID { get; set; }
        public long CustomerOrderLineID { get; set; }
        public long GradeID { get; set; }
        public DateTime MfgDate { get; set; }
        public long PackageID { get; set; }
        public YesNoType PickedFlag { get; set; }
        public long PickProdAltUOMID { get; set; }
        public double PickUOMPickedQty { get; set; }
        public double PickUOMShippedQty { get; set; }
        public long ProductID { get; set; }
        public long ProdWHBatchBinID { get; set; }
        public decimal QtyOrdered { get; set; }
        public double QtyPicked { get; set; }
        public decimal QtyShipped { get; set; }
        public YesNoType ScannedFlag { get; set; }
        public string SerialBatch { get; set; } = "";
        public long SerialBatchID { get; set; }
        public double SOHQtyAllocated { get; set; }
        public decimal SOHQtyOrdered { get; set; }
        public decimal SOHQtyShipped { get; set; }
        public DateTime UseByDate { get; set; }
        public long _BinLocationID { get; set; }
        /// <summary>
        /// _OrigProdWHBatchBinID is a separate value beside ProdWHBatchBinID, and nothing here
        /// copies one into the other.
        /// </summary>
        public long _OrigProdWHBatchBinID { get; set; }
        public long _StockNotesID { get; set; }
        public string _StockNotesText { get; set; } = "";
    }
}
