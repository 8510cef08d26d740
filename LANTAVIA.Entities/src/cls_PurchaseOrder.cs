/*
 * Holds a purchase order's header: supplier and receiver details, dates, status and user IDs,
 * currency and exchange rates, totals in order and local currency, and carton counts. It also owns
 * its lines, cost details and extra charges. Its lines and batch details carry sync attributes,
 * but this class carries none. Strings and collections start empty, not null.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for purchase order.
    /// </summary>
    public class cls_PurchaseOrder
    {
        public long ID { get; set; }
        public string OrderNo { get; set; } = "";
        /// <summary>
        /// _IsReceipt and _CreateBackOrder are bools that start false. Nothing in this class sets
        /// them.
        /// </summary>
        public bool _IsReceipt { get; set; }
        public long SupplierSenderReceiverID { get; set; }
        public long SupplierID { get; set; }
        public long OrderTypeID { get; set; }
        public string BackOrderNo { get; set; } = "";
        /// <summary>
        /// Both addresses start as new objects. Nothing here keeps them in step with
        /// SupplierAddressID, ReceiverAddressID or the two ManFlag values.
        /// </summary>
        public cls_Address SupplierAddress { get; set; } = new cls_Address();
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
        public long CurrencyID { get; set; }
        public string SupplierName { get; set; } = "";
        public string ReceiverName { get; set; } = "";
        public YesNoType PrintedFlag { get; set; }
        public long EnteredByID { get; set; }
        public DateTime OrderDate { get; set; }
        public string SupplierContact { get; set; } = "";
        public string SupplierTelephone { get; set; } = "";
        public string SupplierFax { get; set; } = "";
        public string ReceiverContact { get; set; } = "";
        public DateTime DateWanted { get; set; }
        public string Reference { get; set; } = "";
        public string DeliveryDocketNo { get; set; } = "";
        public long AuthorisedByID { get; set; }
        public string Instructions { get; set; } = "";
        public string _AutoPrintInstruction1 { get; set; } = "";
        public string _AutoPrintInstruction2 { get; set; } = "";
        /// <summary>
        /// SubTotal is decimal while TotalExtraCharges, Tax and TotalAmount are double, so sums
        /// across them need casts.
        /// </summary>
        public decimal SubTotal { get; set; }
        public double TotalExtraCharges { get; set; }
        public double Tax { get; set; }
        public double TotalAmount { get; set; }
        public string OrderNotes { get; set; } = "";
        public long SalesOrderID { get; set; }
        public YesNoType AllowBackorderFlag { get; set; }
        public long PrincipalID { get; set; }
        public long WarehouseID { get; set; }
        public long StatusID { get; set; }
        public DateTime ReceiptDate { get; set; }
        public long ReceiptedByID { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public DateTime ActualReceiptDate { get; set; }
        public string ReceiptNotes { get; set; } = "";
        /// <summary>
        /// Copying the order only shares these lists. cls_PurchaseOrderLine.Clone copies one line,
        /// with its own batch details.
        /// </summary>
        public List<cls_PurchaseOrderLine> PurchaseOrderLines { get; set; } = new List<cls_PurchaseOrderLine>();
        public bool _CreateBackOrder { get; set; }
        public List<cls_PurchaseOrderCostDetail> PurchaseOrderCostDetails { get; set; } = new List<cls_PurchaseOrderCostDetail>();
        /// <summary>
        /// Starts as the shared zero-length array. Being an array, it cannot grow, so adding a
        /// charge means assigning a new array.
        /// </summary>
        public cls_PurchaseOrderExtraCharges[] PurchaseOrderExtraCharges { get; set; } = Array.Empty<cls_PurchaseOrderExtraCharges>();
        public long IncotermID { get; set; }
        public double BuyExchangeRateOrig { get; set; }
        /// <summary>
        /// These rates are double, while each line's _BuyExchangeRate is decimal.
        /// </summary>
        public double BuyExchangeRate { get; set; }
        public long OrigCurrencyID { get; set; }
        public YesNoType SupplierManFlag { get; set; }
        public long SupplierAddressID { get; set; }
        public YesNoType ReceiverManFlag { get; set; }
        public long ReceiverAddressID { get; set; }
        public string ReceiverTelephone { get; set; } = "";
        public YesNoType AllowEarlyFlag { get; set; }
        public string ShipVia { get; set; } = "";
        public long CustomerOrderID { get; set; }
        public long FinancialStatusID { get; set; }
        public DateTime ETADate { get; set; }
        /// <summary>
        /// The local totals mirror SubTotal, TotalExtraCharges, Tax and TotalAmount, but all four
        /// are double.
        /// </summary>
        public double LocalSubTotal { get; set; }
        public double LocalTotalExtraCharges { get; set; }
        public double LocalTax { get; set; }
        public double LocalTotalAmount { get; set; }
        public long ChargeZoneID { get; set; }
        public YesNoType OverseasOrder { get; set; }
        public long InvoiceID { get; set; }
        /// <summary>
        /// Nothing in this class sets MaxNumberUsed, so it stays 0 until assigned.
        /// </summary>
        public int MaxNumberUsed { get; set; }
        public YesNoType ExtMovementFlag { get; set; }
        public DateTime ExportedDate { get; set; }
        public YesNoType CostsNotUpdated { get; set; }
        public string CostPort { get; set; } = "";
        public long PaymentTermsID { get; set; }
        public YesNoType IsReCalcExchangeRate { get; set; }
        /// <summary>
        /// ExpectedCartons is decimal while TotalCartons is int, so comparing them mixes the two
        /// types.
        /// </summary>
        public decimal ExpectedCartons { get; set; }
        public YesNoType AllowReceiptByCarton { get; set; }
        public int TotalCartons { get; set; }
        public YesNoType StockReportedFlag { get; set; }
        public DateTime DateCreated { get; set; }
    }
}
