/*
 * Carries one incoming stock transaction advice line, placed in its batch by BatchNo and
 * LineNumber. It holds order, product, quantity, document numbers, cancel outcome and download
 * state. String fields start empty rather than null, and the DateTime fields stay
 * DateTime.MinValue until set.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    // Advice sent from customer to warehouse
    // Corresponds with GM_STRIN_rec (Global Messenger StockTran Incoming Record)

    #region Stock Transaction Advice
    public class cls_GM_StockTransactionAdvice
    {
        public long ID { get; set; }

        public string BatchNo { get; set; } = "";

        // DB = SUBSTRING(cast(GMSTRIN_MESSAGETYPE as character(3)),1,3) as MessageType
        // MessageType is SUBSTRING(GMSTRIN_MESSAGETYPE,1,3)
        public string MessageType { get; set; } = "";

        public int LineNumber { get; set; }

        public string CustOrderNo { get; set; } = "";

        public DateTime OrderDate { get; set; }

        public string CustOrderType { get; set; } = "";

        public string ProductCode { get; set; } = "";

        public string Reference { get; set; } = "";

        /// <summary>
        /// A double, so fractional quantities pass through unchanged; no sign or range is enforced
        /// here.
        /// </summary>
        public double TransactionQty { get; set; }

        public string POrderNumber { get; set; } = "";

        public string DeliveryDocketNo { get; set; } = "";

        public string InvoiceNumber { get; set; } = "";

        public eGMCancelType CancelType { get; set; }

        public YesNoType CancelSuccessFlag { get; set; }

        public string Comments { get; set; } = "";

        /// <summary>
        /// DownloadDate and DownloadFlag are separate properties, and nothing in this class keeps
        /// them consistent.
        /// </summary>
        public DateTime DownloadDate { get; set; }

        public YesNoType DownloadFlag { get; set; }
    }
    #endregion
}
