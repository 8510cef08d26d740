/*
 * Records one batch or serial allocation within a stock movement line and links back to that line
 * and its movement by ID. It holds the source batch bin, the target bin, grade fields, and the
 * quantities transferred, picked, put away and reserved.
 */
using LANTAVIA.Enums;
using System;



namespace LANTAVIA.Entities
{
    public class cls_StockMovementBatchDetail
    {
        public long ID { get; set; }
        public long StockMovementLineID { get; set; }
        public long StockMovementID { get; set; }
        public long ProductID { get; set; }
        public long GradeID { get; set; }
        public string SerialBatch { get; set; } = "";
        public DateTime MfgDate { get; set; }
        public DateTime UseByDate { get; set; }
        public double TransferQty { get; set; }
        public double SOHQuantity { get; set; }
        public long FromProdWHBatchBinID { get; set; }
        public long ToBinLocationID { get; set; }
        public long NewGradeID { get; set; }
        public long RegradeReasonID { get; set; }
        /// <summary>
        /// SerialBatch and ManualReason start as empty strings, but _StockNotesText has no
        /// initialiser and stays null until it is set.
        /// </summary>
        public string ManualReason { get; set; } = "";
        public long ToProductID { get; set; }
        public long PackageID { get; set; }
        public double FromSOHQtyPicked { get; set; }
        public double ToSOHQtyPutAway { get; set; }
        public double SOHQtyReserved { get; set; }
        public DateTime _LastReceiptDate { get; set; }
        public long _FromBinLocationID { get; set; }
        public long _UOMID { get; set; }
        public double _ProductCost { get; set; }
        public string _StockNotesText { get; set; }
        public long _StockNotesID { get; set; }
    }
}
