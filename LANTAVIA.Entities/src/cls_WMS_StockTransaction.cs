/*
 * Holds one stock movement: a product and quantity at a principal, warehouse, bin, batch and
 * grade, with dates, a transaction type and a reference to its source. It implements ICloneable so
 * that callers can copy a transaction and change fields on the copy.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_StockTransaction] table.
    /// </summary>
    public class cls_WMS_StockTransaction : ICloneable
    {
        public long ID { get; set; }
        /// <summary>
        /// Qty is decimal and TransactionQty is double; they are separate properties, so setting
        /// one leaves the other unchanged.
        /// </summary>
        public decimal Qty { get; set; }
        public double TransactionQty { get; set; }
        public long ProductID { get; set; }
        /// <summary>
        /// DocumentDate and TransactionDate are separate values, each paired with its own opening
        /// balance quantity further down.
        /// </summary>
        public DateTime DocumentDate { get; set; }
        public long PrincipalID { get; set; }
        public long WarehouseID { get; set; }
        public long BinLocationID { get; set; }
        public string Serial_Batch { get; set; } = "";
        public long GradeID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public DateTime TransactionDate { get; set; }
        public StockTransType TransactionType { get; set; }
        public long ReferenceID { get; set; }
        public long UserID { get; set; }
        public long UOMID { get; set; }
        public long PackageID { get; set; }
        public long ReferenceDetailLineID { get; set; }
        public long StockNotesID { get; set; }
        public string _ReasonDesc { get; set; } = "";
        public string Reference { get; set; } = "";
        public string _StockNotesText { get; set; } = "";
        public bool _IsWIPLocation { get; set; }
        public double DocDateOpenBalQty { get; set; }
        public double TxnDateOpenBalQty { get; set; }
        public long ReasonID { get; set; }
        public string ManualReason { get; set; } = "";
        public string NonTraceSerialBatch { get; set; } = "";
        public YesNoType isImported { get; set; }
        public DateTime DateExported { get; set; }
        public YesNoType isExported { get; set; }
        public double _StockOrderedQty { get; set; }
        public double _StockReceivedQty { get; set; }
        public string _SQL_ReferenceID { get; set; } = "";
        /// <summary>
        /// Starts empty; Clone shares this same list with the copy, so adding receipt details to
        /// either one shows in both.
        /// </summary>
        public List<cls_WMS_ProdWHBatchBinReceipt> ReceiptDetails { get; set; } = new List<cls_WMS_ProdWHBatchBinReceipt>();

        /// <summary>
        /// Shallow copy: lists and objects held by this one are shared with the copy.
        /// </summary>
        public object Clone()
        {
            // Strings and numbers come out independent because they are immutable or copied by
            // value, but ReceiptDetails stays one list; assign a new list on the copy before
            // changing it.
            return MemberwiseClone();
        }
    }
}
