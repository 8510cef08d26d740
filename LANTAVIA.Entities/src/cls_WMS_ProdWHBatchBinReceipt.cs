/*
 * Records one receipt of stock into a product-warehouse batch bin. It holds the reference type,
 * reference ID and detail line, the date, the quantity and a negative-receipt flag.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_WMS_ProdWHBatchBinReceipt
    {
        public Int64 ID { get; set; }
        public Int64 ReferenceTypeID { get; set; }
        public Int64 ReferenceID { get; set; }
        public DateTime ReceiptDate { get; set; }
        public Double SOHQty { get; set; }
        public Int64 ProdWHBatchBinID { get; set; }
        public YesNoType NegativeReceiptFlag { get; set; }

        public Int64 ReferenceDetailLineID { get; set; }
    }
}
