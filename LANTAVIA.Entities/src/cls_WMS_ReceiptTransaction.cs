/*
 * Records one transaction against a receipt: the document date, the transaction date, the quantity
 * and the stock transaction type.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_WMS_ReceiptTransaction
    {
        public Int64 ID { get; set; }
        public Int64 ReceiptID { get; set; }
        public DateTime DocumentDate { get; set; }
        public DateTime TransactionDate { get; set; }
        public Double TransactionQty { get; set; }
        public StockTransType TransactionType { get; set; }
    }
}
