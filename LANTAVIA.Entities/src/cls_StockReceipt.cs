using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Represents a stock receipt.
    /// </summary>
    public class cls_StockReceipt
    {
        /// <summary>
        /// Gets or sets the ID of the stock receipt.
        /// </summary>
        public Int64 ID { get; set; }

        /// <summary>
        /// Gets or sets the stock receipt number.
        /// </summary>
        public string StockReceiptNo { get; set; } = "";

        /// <summary>
        /// Gets or sets the stock receipt date.
        /// </summary>
        public DateTime StockReceiptDate { get; set; }

        /// <summary>
        /// Gets or sets the shipping date.
        /// </summary>
        public DateTime ShippingDate { get; set; }

        /// <summary>
        /// Gets or sets the ETA.
        /// </summary>
        public DateTime ETA { get; set; }

        /// <summary>
        /// Gets or sets the reference.
        /// </summary>
        public string Reference { get; set; } = "";

        /// <summary>
        /// Gets or sets the notes.
        /// </summary>
        public string Notes { get; set; } = "";

        /// <summary>
        /// Gets or sets the supplier ID.
        /// </summary>
        public Int64 SupplierID { get; set; }

        /// <summary>
        /// Gets or sets the principal ID.
        /// </summary>
        public Int64 PrincipalID { get; set; }

        /// <summary>
        /// Gets or sets the warehouse ID.
        /// </summary>
        public Int64 WarehouseID { get; set; }

        /// <summary>
        /// Gets or sets the user ID.
        /// </summary>
        public Int64 UserID { get; set; }

        /// <summary>
        /// Gets or sets the stock order ID.
        /// </summary>
        public Int64 StockOrderID { get; set; }

        /// <summary>
        /// Gets or sets the created date and time.
        /// </summary>
        public DateTime CreatedDateTime { get; set; }

        /// <summary>
        /// Gets or sets the stock receipt lines.
        /// </summary>
        public cls_WMS_StockTransaction[] StockReceiptLines { get; set; } = new cls_WMS_StockTransaction[] { };

        // Following are extra bits for linking information
        /// <summary>
        /// Gets or sets the warehouse code.
        /// </summary>
        public string _WarehouseCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the warehouse description.
        /// </summary>
        public string _WarehouseDescription { get; set; } = "";

        /// <summary>
        /// Gets or sets the principal code.
        /// </summary>
        public string _PrincipalCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the principal description.
        /// </summary>
        public string _PrincipalDescription { get; set; } = "";

        /// <summary>
        /// Gets or sets the supplier code.
        /// </summary>
        public string _SupplierCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the supplier description.
        /// </summary>
        public string _SupplierDescription { get; set; } = "";

        /// <summary>
        /// Gets or sets the status code.
        /// </summary>
        public string _StatusCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the status description.
        /// </summary>
        public string _StatusDescription { get; set; } = "";

        /// <summary>
        /// Gets or sets the stock order code.
        /// </summary>
        public string _StockOrderCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the SQL stock receipt number.
        /// </summary>
        public string _SQL_StockReceiptNo { get; set; } = "";
    }
}
