/*
 * Models a stock order with its header, parties, dates, money totals and flags, its order lines
 * and extra charges, and a set of underscore-prefixed properties. Clone returns a copy whose line
 * and charge arrays can be replaced entry by entry without touching the original. GetTotalCubic
 * and GetTotalWeight fold the lines into decimal totals and return zero when there are no lines.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_StockOrder
    {
        public long ID { get; set; }
        public string OrderNo { get; set; } = "";
        public long PrincipalID { get; set; }
        public YesNoType PrincipalManFlag { get; set; }
        public long PrincipalSenderID { get; set; }
        public long PrincipalAddressID { get; set; }
        public long SupplierID { get; set; }
        public YesNoType SupplierManFlag { get; set; }
        public long SupplierAddressID { get; set; }
        public long WarehouseID { get; set; }
        public YesNoType ReceiverManFlag { get; set; }
        public long ReceiverAddressID { get; set; }
        public DateTime OrderDate { get; set; }
        public DateTime DateWanted { get; set; }
        public long CustomerOrderID { get; set; }
        public long OrderTypeID { get; set; }
        public long EnteredByID { get; set; }
        public YesNoType PrintedFlag { get; set; }
        public long CurrencyID { get; set; }
        public double BuyExchangeRate { get; set; }
        public double SellExchangeRate { get; set; }
        public long StatusID { get; set; }
        public long FinancialStatusID { get; set; }
        public DateTime ETADate { get; set; }
        public DateTime ReceiptDate { get; set; }
        public long ReceiptedByID { get; set; }
        public double SubTotal { get; set; }
        public double TotalExtraCharges { get; set; }
        public double Tax { get; set; }
        public double TotalAmount { get; set; }
        public long ChargeZoneID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public DateTime DateEntered { get; set; }
        public YesNoType OverseasOrder { get; set; }
        public long AssignedToID { get; set; }
        public YesNoType ImportedFlag { get; set; }
        public YesNoType RequiresPickup { get; set; }
        public string BackOrderNo { get; set; } = "";
        public long ConsignmentID { get; set; }
        public long ChargeTypeID { get; set; }
        public string PrincipalName { get; set; } = "";
        public string PrincipalContact { get; set; } = "";
        public string PrincipalTelephone { get; set; } = "";
        public string PrincipalFax { get; set; } = "";
        public string SupplierName { get; set; } = "";
        public string SupplierContact { get; set; } = "";
        public string SupplierTelephone { get; set; } = "";
        public string SupplierFax { get; set; } = "";
        public string ReceiverName { get; set; } = "";
        public string ReceiverContact { get; set; } = "";
        public string ReceiverTelephone { get; set; } = "";
        /// <summary>
        /// These two flags default to Yes; every other YesNoType property starts at the enum's
        /// default value.
        /// </summary>
        public YesNoType AllowEarlyFlag { get; set; } = YesNoType.Yes;
        public YesNoType AllowPartialFlag { get; set; } = YesNoType.Yes;
        public string ShipVia { get; set; } = "";
        public string Reference { get; set; } = "";
        public string Instructions { get; set; } = "";
        public string OrderNotes { get; set; } = "";
        public string DeliveryDocketNo { get; set; } = "";
        public string ReceiptNotes { get; set; } = "";
        public string SupplierInvoiceNo { get; set; } = "";
        public string JobReference { get; set; } = "";
        /// <summary>
        /// The attributes take effect only when DataAnnotations validation runs. StringLength caps
        /// the value at 100 characters, with the message "The CustomerReference field has a maximum
        /// length of 100 characters." Required rejects null, empty or whitespace text, so the
        /// default empty string fails validation until a value is set.
        /// </summary>
        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        [Required]
        public string CustomerReference { get; set; } = "";
        public YesNoType AllItemsScanned { get; set; }      // '1 = Yes :: 0 = No
        public YesNoType IsStockReturn { get; set; }        // 1 = Yes :: 0 = No
        public string CustomerDocRef { get; set; } = "";
        public YesNoType ReleaseForReceipt { get; set; }    // 1 = Release receipt to warehouse before Supplier Invoice processed :: 0 = No
        public YesNoType CreatedFromCustomerOrder { get; set; } // 1 = Created From Customer Order :: 0 = No
        public string ExternalOrderType { get; set; } = "";
        public string PrincipalWHCode { get; set; } = "";   // This is the value where the 'warehouse' has its 'Principal's Warehouse Code' field populated.
        public string ExternalInvoiceStatus { get; set; } = "";
        public string UserDefined1 { get; set; } = "";
        public string UserDefined2 { get; set; } = "";
        public string UserDefined3 { get; set; } = "";
        public YesNoType PickupNotificationSent { get; set; }   // 1 = Pickup notification has been sent
        public DateTime PickupDate { get; set; }     // Needed in import where each row is a pickup (using receivers as suppliers)
        public YesNoType HaveEmailedFlag { get; set; }  // 1 = order has been emailed / 0 = hasn't been emailed
        public YesNoType IsTransfer { get; set; }       // 1 = Transfer - 0 Not
        public long GradeID { get; set; }               // Required for transfer of stock with a grade being set (as a value).
        /// <summary>
        /// Both arrays start empty rather than null, so the totals below return zero on a new
        /// order; Clone still checks for null in case they are reassigned.
        /// </summary>
        public cls_StockOrderLine[] StockOrderLines { get; set; } = Array.Empty<cls_StockOrderLine>();
        public cls_StockOrderExtraCharges[] StockOrderExtraCharges { get; set; } = Array.Empty<cls_StockOrderExtraCharges>();
        public cls_Address PrincipalAddress { get; set; } = new cls_Address();
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
        /// <summary>
        /// Principal has no initialiser and is null on a new order, unlike PrincipalAddress,
        /// ReceiverAddress and Customer.
        /// </summary>
        public cls_WMS_Principal Principal { get; set; }
        public long WebUserID { get; set; }
        public List<cls_StockOrderImportException> StockOrderImportExceptions { get; set; } = new List<cls_StockOrderImportException>() { };
        public bool _IsReceipt { get; set; }
        public bool _CreateBackOrder { get; set; }
        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public long _DebtorID { get; set; }
        public long _ParentWarehouseID { get; set; }
        public bool _WarehouseInStocktake { get; set; }
        public bool _WarehouseCreateCrossDockOrders { get; set; }
        public cls_TMS_Consignment _NewConsignment { get; set; }
        /// <summary>
        /// This is to make the system recalculate the window for the receipt (of an existing order). Original is if the receipt date has changed.
        /// </summary>
        public bool _ReceiptDetailsChanged { get; set; }
        public long _OrigStatusID { get; set; }
        public long _ChargeTypePricingCodeID { get; set; }
        public bool _EmailOrder { get; set; }
        /// <summary>
        /// Makes a shallow copy with MemberwiseClone, then gives the copy its own line and
        /// extra-charge arrays. Array.Clone copies only the element references, so the copy can
        /// replace entries without affecting the original, but editing a line object changes it in
        /// both orders. All other reference members stay shared, such as the addresses, Principal,
        /// Customer, the import exception list and _NewConsignment.
        /// </summary>
        public cls_StockOrder Clone()
        {

            var clonedOrder = (cls_StockOrder)this.MemberwiseClone();
            // MemberwiseClone already copies a null array as null, so the check only skips the
            // Clone call, which would throw on null.
            if (this.StockOrderLines != null)
                clonedOrder.StockOrderLines = (cls_StockOrderLine[])this.StockOrderLines.Clone();
            if (this.StockOrderExtraCharges != null)
                clonedOrder.StockOrderExtraCharges = (cls_StockOrderExtraCharges[])this.StockOrderExtraCharges.Clone();
            
            return clonedOrder;
        }

        /// <summary>
        /// Adds each line's share to a running decimal total, and a null or empty lines array
        /// returns 0. Every element must be non-null, because each one is read directly.
        /// </summary>
        public decimal GetTotalCubic()
        {
            decimal val = 0;

            if (StockOrderLines is object && StockOrderLines.AsEnumerable().Count() > 0)
            {
                foreach (var line in StockOrderLines)
                {
                    // A line whose service UOM type is VaryingBy adds its service quantity as it
                    // stands; any other line adds product volume times service quantity. For
                    // example, a line with volume 0.5 and quantity 4 adds 2, a VaryingBy line with
                    // quantity 3 adds 3, and the total is 5.
                    if (line._ServiceUOMType == eUOMType.VaryingBy)
                        val += (decimal)line.ServiceQuantity;
                    else
                        val += line._ProductVolume * (decimal)line.ServiceQuantity;
                }
            }
            return val;

        }
        /// <summary>
        /// Sums product weight times service quantity over all lines, without the VaryingBy case
        /// that GetTotalCubic has, and returns 0 for null or empty lines. For example, weights 2
        /// and 1.5 with quantities 3 and 2 give 6 + 3 = 9.
        /// </summary>
        public decimal GetTotalWeight()
        {
            decimal val = 0;

            if (StockOrderLines is object && StockOrderLines.Count() > 0)
            {
                val = StockOrderLines.AsEnumerable().Sum(x => x._ProductWeight * (decimal)x.ServiceQuantity);
            }

            return val;
        }
        public cls_StockOrder()
        {
        }

    }
}
