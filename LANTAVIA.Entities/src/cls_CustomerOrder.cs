/*
 * Holds one warehouse customer order together with child collections for its lines, extra charges,
 * import exceptions, shipment details and packages, plus its customer, destination address and
 * principal. Most collections and object members start non-null, so code can add lines or read the
 * customer on a new order without null checks. Principal and _NewConsignment are the exceptions
 * and start null. The one computation, GetTotalCubic, sums the Volume of the shipment details held
 * in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Warehouse customer order (CustomerOrder table) with its lines, charges, shipment details and exceptions.
    /// </summary>
    public class cls_CustomerOrder
    {
        /// <summary>
        /// Value looked up in the CUSTOMER_ORDER_PHYSICAL_STATUS parameter group (clsParamVar.GetID).
        /// Picked matches eCustOrdPhysicalStatus.Picked; ConsignmentPrepared has no member there and
        /// takes the next free value.
        /// </summary>
        public enum OrderStatusEnum
        {
            /// <summary>
            /// The cast ties this member to eCustOrdPhysicalStatus.Picked, so if that enum value
            /// changes, this member changes with it.
            /// </summary>
            Picked = (int)eCustOrdPhysicalStatus.Picked,
            /// <summary>
            /// Unlike Picked, this value is written out as a literal, so it stays 12 whatever
            /// values eCustOrdPhysicalStatus holds.
            /// </summary>
            ConsignmentPrepared = 12
        }

        public long ID { get; set; }
        public YesNoType AllItemsScanned { get; set; }
        public YesNoType AllowPartialBackorders { get; set; }
        public long AssignedToID { get; set; }
        public string BackOrderNo { get; set; } = "";
        public long BulkPickSlipID { get; set; }
        public long CarrierID { get; set; }
        public long CarrierServiceID { get; set; }
        public long ChargeTypeID { get; set; }
        public long ChargeZoneID { get; set; }
        public long ConfirmationFileTypeID { get; set; }
        public long ConsignmentDebtorID { get; set; }
        public long ConsignmentID { get; set; }
        public string ConsignmentReference { get; set; } = "";
        /// <summary>
        /// Customer is a full debtor object kept apart from CustomerID; setting one does not update
        /// the other.
        /// </summary>
        public cls_Debtor Customer { get; set; } = new cls_Debtor();
        public string CustomerDocRef { get; set; } = "";
        public long CustomerID { get; set; }
        /// <summary>
        /// Unlike the other child collections, which are Lists, this is an array that starts as the
        /// shared empty array. Charges are replaced by assigning a new array, and TotalExtraCharges
        /// is not recomputed from it here.
        /// </summary>
        public cls_CustomerOrderExtraCharges[] CustomerOrderExtraCharges { get; set; } = Array.Empty<cls_CustomerOrderExtraCharges>();
        public List<cls_CustomerOrderImportExceptions> CustomerOrderImportExceptions { get; set; } = new List<cls_CustomerOrderImportExceptions>();
        /// <summary>
        /// The lines start as an empty List, so Add works on a new order. Each line carries its own
        /// BatchDetailLines.
        /// </summary>
        public List<cls_CustomerOrderLine> CustomerOrderLines { get; set; } = new List<cls_CustomerOrderLine>();
        /// <summary>
        /// GetTotalCubic reads this list. If a caller sets it to null, that method returns zero
        /// volume instead of throwing.
        /// </summary>
        public List<cls_CustomerOrderShipmentDetail> CustomerOrderShipmentDetails { get; set; } = new List<cls_CustomerOrderShipmentDetail>();
        public YesNoType CustomerPickupFlag { get; set; }
        public string CustomerReference { get; set; } = "";
        public DateTime DateEntered { get; set; }
        public DateTime DeliveryDate { get; set; }
        public YesNoType DeliveryFlag { get; set; }
        public YesNoType DeliveryRequired { get; set; }
        public long DeliveryRunID { get; set; }
        public DateTime DespatchDate { get; set; }
        public YesNoType DespatchDockedPrinted { get; set; }
        public int DespatchPrintCount { get; set; }
        public cls_Address DestinationAddress { get; set; } = new cls_Address();
        public long DestinationAddressID { get; set; }
        public long DestinationAreaID { get; set; }
        public string DestinationContactName { get; set; } = "";
        public long DestinationID { get; set; }
        public YesNoType DestinationManAddress { get; set; }
        public string DestinationName { get; set; } = "";
        public string DestinationTelephoneNo { get; set; } = "";
        public long DispatchBinID { get; set; }
        public long DriverID { get; set; }
        public YesNoType EDIPODResponseRequired { get; set; }
        public YesNoType EDIPODResponseSent { get; set; }
        public long EnteredByID { get; set; }
        public string ExternalInvoiceStatus { get; set; } = "";
        public string ExternalOrderType { get; set; } = "";
        public long FinancialStatusID { get; set; }
        public YesNoType GradedStockOnly { get; set; }
        public long GradeID { get; set; }
        public string ImportFileName { get; set; } = "";
        public string Instructions { get; set; } = "";
        public YesNoType IsImported { get; set; }
        public YesNoType IsTransfer { get; set; }
        public string JobReference { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public YesNoType NeedsReAllocationFlag { get; set; }
        public string Notes { get; set; } = "";
        public long OperationalStatusID { get; set; }
        public string Operator { get; set; } = "";
        public DateTime OrderDate { get; set; }
        public YesNoType OrderExportedFlag { get; set; }
        public YesNoType OrderImported { get; set; }
        public string OrderNo { get; set; } = "";
        public YesNoType OrderPrinted { get; set; }
        public DateTime OriginalDeliveryDate { get; set; }
        public List<cls_CustomerOrderPackage> PackageLines { get; set; } = new List<cls_CustomerOrderPackage>();
        public DateTime PickDateWanted { get; set; }
        public long PickedByUserID { get; set; }
        public int PickSlipPrintCount { get; set; }
        /// <summary>
        /// Principal has no initializer, so it stays null until it is assigned and must be checked
        /// before use.
        /// </summary>
        public cls_WMS_Principal Principal { get; set; }
        public long PrincipalID { get; set; }
        public string PrincipalWHCode { get; set; } = "";
        public string ReceiverEmailAddress { get; set; } = "";
        public string Reference { get; set; } = "";
        public YesNoType ReleaseForPicking { get; set; }
        public long SalesAreaID { get; set; }
        public long SalesmanID { get; set; }
        public YesNoType SpecialRequirements { get; set; }
        public long StockOrderID { get; set; }
        public long SubcontractorCalcAccountID { get; set; }
        public long SubcontractorChargeAccountID { get; set; }
        public long SubcontractorID { get; set; }
        /// <summary>
        /// SubTotal, Tax, TotalAmount and TotalExtraCharges are stored decimals. This class does
        /// not derive TotalAmount from SubTotal and Tax, so each keeps the value it was loaded or
        /// set with.
        /// </summary>
        public decimal SubTotal { get; set; }
        public decimal Tax { get; set; }
        public DateTime TimedJobDeliveryTime { get; set; }
        public DateTime TimedJobPickupTime { get; set; }
        public decimal TotalAmount { get; set; }
        public decimal TotalExtraCharges { get; set; }
        public string TrackingNumber { get; set; } = "";
        public long TransferStockOrderID { get; set; }
        public string UserDefined1 { get; set; } = "";
        public string UserDefined2 { get; set; } = "";
        public string UserDefined3 { get; set; } = "";
        public string UserDefined4 { get; set; } = "";
        public string UserDefined5 { get; set; } = "";
        public long WarehouseID { get; set; }
        public YesNoType WasPicked { get; set; }
        public long WebUserID { get; set; }
        public long _ChargeTypePricingCodeID { get; set; }
        /// <summary>
        /// _NewConsignment starts null, while _NewStockOrder starts as a new cls_StockOrder. On a
        /// fresh order, only the stock order can be read without a null check.
        /// </summary>
        public cls_TMS_Consignment _NewConsignment { get; set; }
        public cls_StockOrder _NewStockOrder { get; set; } = new cls_StockOrder();
        /// <summary>
        /// These hold a second area and status value beside DestinationAreaID and
        /// OperationalStatusID; this class neither fills nor compares them.
        /// </summary>
        public long _OrigDestinationAreaID { get; set; }
        public long _OrigOperationalStatusID { get; set; }
        public long _ParentWarehouseID { get; set; }
        public bool _WarehouseInStocktake { get; set; }

        /// <summary>
        /// Total volume of the order: the sum of its shipment details' Volume, as GetShipmentTotals sums
        /// it in the database.
        /// </summary>
        public decimal GetTotalCubic()
        {
            // The method returns 0 both when the list is null and when it is empty, because Sum
            // over no items gives 0. For example, details with Volume 1.5 and 2.25 give 3.75. Each
            // Volume is taken as stored and is not recomputed from Length, Width, Height or Qty.
            return CustomerOrderShipmentDetails == null ? 0 : CustomerOrderShipmentDetails.Sum(x => x.Volume);
        }
    }
}
