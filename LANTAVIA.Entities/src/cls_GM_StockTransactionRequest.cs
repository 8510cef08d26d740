/*
 * Carries one outgoing collection request line, placed in its batch by BatchNo and LineNumber. It
 * holds customer order, product, quantity, shipping or instruction text, the cash-on-delivery
 * amount and processing state. It also holds the OrderID and ConsignmentID it links to. Strings
 * start empty and dates stay DateTime.MinValue until set.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    // Collection request sent from customer to warehouse
    // Corresponds with GM_STROut_rec (Global Messenger StockTran Outgoing Record)

    #region Stock Transaction Request
    public class cls_GM_StockTransactionRequest
    {
        public long ID { get; set; }

        public string BatchNo { get; set; } = "";

        // DB: "GMSTROUT_MESSAGETYPE as MessageType"
        public string MessageType { get; set; } = "";

        public string CustomerOrderNo { get; set; } = "";
 
        public string CustomerOrderType { get; set; } = "";

        public int LineNumber { get; set; }

        public string ProductCode { get; set; } = "";

        public DateTime DocumentDate { get; set; }

        // Global Messenger field name: Qty
        public double TransactionQty { get; set; }

        /// <summary>
        /// Each of these four strings carries either a ship-to line or an instruction line, as the
        /// paired names show. Which meaning applies is not decided in this class.
        /// </summary>
        public string ShipName_Instructions1 { get; set; } = "";

        public string ShipAdd1_Instructions2 { get; set; } = "";

        public string ShipAdd2_Instructions3 { get; set; } = "";

        public string ShipAdd3_Instructions4 { get; set; } = "";

        public int CancelType { get; set; }

        public double COD_AmountToCollect { get; set; }

        // Transaction Type (DocumentType)
        public eGMCancelType DocumentType { get; set; }
        public string Comment { get; set; } = "";

        public string NameOfPersonPaying { get; set; } = "";

        public DateTime DownloadDate { get; set; }

        public YesNoType Processed { get; set; }

        public DateTime ProcessedDate { get; set; }

        public long OrderID { get; set; }

        public long ConsignmentID { get; set; }
    }
    #endregion
}
