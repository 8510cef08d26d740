/*
 * Defines the sales order entity as properties annotated for the sync layer. The Table attribute
 * names the SalesOrder table. Each property's Field attribute sets a Sync flag, and on ID fields
 * DependantClass and GUIDLookupTable name the entity or PARAM list the ID refers to. Besides
 * stored columns, the order holds related objects (customer, prospect, address, fleet, deposit),
 * child collections of lines, extra charges and packages, and underscore-prefixed values, all
 * marked Sync = false. Clone gives the copy separate arrays and separate package and signature
 * lists, while other reference properties stay shared. GetTotalWeight and GetTotalVolume total the
 * non-deleted order lines, and the weight is raised to a volume-based figure when that is larger.
 */
using static LANTAVIA.Entities.cls_Sync;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;

namespace LANTAVIA.Entities
{

    /// <summary>
    /// SyncType names the same cls_Sync type that the class derives from.
    /// </summary>
    [Table("SalesOrder",IsSync =true,SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_SalesOrder:cls_Sync 
    {
        /// <summary>
        /// The row's own ID is marked Sync = false, whereas most ID fields below pair their Sync
        /// flag with DependantClass and GUIDLookupTable to name the record they point to.
        /// </summary>
        [Field(Sync = false)]
        public long ID { get; set; } 
        [Field(Sync = true)]
        public string OrderNo { get; set; } = ""; 
        [Field(Sync = true)]
        public string BackOrderNo { get; set; } = ""; 
        /// <summary>
        /// StringLength caps CustomerReference at 100 characters. When the message is formatted,
        /// {0} takes the field name and {1} takes 100.
        /// </summary>
        [Field(Sync = true)]
        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        public string CustomerReference { get; set; } = ""; 
     
        [Field(Sync = true)]
        public DateTime OrderDate { get; set; } 

        /// <summary>
        /// CustomerID is marked for sync with a Debtor lookup, while ProspectID below is marked
        /// Sync = false, so the two customer links are treated differently.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookupTable = "Debtor", GUIDLookup = true)]
        public long CustomerID { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_Prospect", GUIDLookupTable = "Prospect", GUIDLookup = true)]
        public long ProspectID { get; set; } 

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Employee", GUIDLookupTable = "Employee", GUIDLookup = true)]
        public long EmployeeID { get; set; } 
        [Field(Sync = true)]
        public int CustomerPickupFlag { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_SenderReceiver", GUIDLookupTable = "SenderReceiver", GUIDLookup = true)]
        public long DestinationID { get; set; } 
        [Field(Sync = true)]
        public int DestinationManAddress { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookupTable = "Address", GUIDLookup = true)]
        public long DestinationAddressID { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_PickupDeliveryArea", GUIDLookupTable = "PickupDeliveryArea", GUIDLookup = true)]
        public long DestinationAreaID { get; set; } 
        [Field(Sync = true)]
        public string DestinationName { get; set; } = ""; 
        [Field(Sync = true)]
        public string DestinationContactName { get; set; } = ""; 
        [Field(Sync = true)]
        public string DestinationTelephoneNo { get; set; } = ""; 
        /// <summary>
        /// DateTime properties in this class have no initializer, so an unset date holds
        /// default(DateTime), which equals DateTime.MinValue.
        /// </summary>
        [Field(Sync = true)]
        public DateTime DeliveryDate { get; set; } 
        [Field(Sync = true)]
        public DateTime DeliveryTimeFrom { get; set; } 
        [Field(Sync = true)]
        public DateTime DeliveryTimeTo { get; set; } 
        /// <summary>
        /// DeliveryFlag, CreditStock and AllowPartialBackorders start as Yes on a new order. The
        /// other YesNoType flags start at the enum's default value.
        /// </summary>
        [Field(Sync = true)]
        public Enums.YesNoType DeliveryFlag { get; set; } = Enums.YesNoType.Yes; 

        /// <summary>
        /// This is the only field that sets FilterName, passing WarehouseId alongside its warehouse
        /// lookup.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookupTable = "WMS_Warehouse", GUIDLookup = true, FilterName = "WarehouseId")]
        public long WarehouseID { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookupTable = "WMS_BinLocation", GUIDLookup = true)]
        public long DispatchBinID { get; set; }

        /// <summary>
        /// Status and classification IDs such as this one point into the shared PARAM table. The
        /// part of DependantClass after "Param." names which parameter list the ID belongs to, here
        /// SALES_ORDER_PHYSICAL_STATUS.
        /// </summary>
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_PHYSICAL_STATUS", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long OperationalStatusID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_FINANCIAL_STATUS", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long FinancialStatusID { get; set; } 
        [Field(Sync = true)]
        public int OrderPrinted { get; set; } 
        [Field(Sync = true)]
        public int DespatchDockedPrinted { get; set; } 
        /// <summary>
        /// The totals are plain stored values; nothing in this class adds them up from the lines or
        /// extra charges, so they change only when set directly.
        /// </summary>
        [Field(Sync = true)]
        public double SubTotal { get; set; } 
        [Field(Sync = true)]
        public double TotalExtraCharges { get; set; } 
        [Field(Sync = true)]
        public double Tax { get; set; } 
        [Field(Sync = true)]
        public double TotalAmount { get; set; } 
        [Field(Sync = true)]
        public double LocalSubTotal { get; set; } 
        [Field(Sync = true)]
        public double LocalTotalExtraCharges { get; set; } 
        [Field(Sync = true)]
        public double LocalTax { get; set; } 
        [Field(Sync = true)]
        public double LocalTotalAmount { get; set; } 
        /// <summary>
        /// ExciseDutyAmount is a decimal while the totals above are double, so combining them needs
        /// an explicit conversion.
        /// </summary>
        [Field(Sync = true)]
        public decimal ExciseDutyAmount { get; set; } 
        [Field(Sync = true)]
        public int IsExciseExempt { get; set; } 
        [Field(Sync = true)]
        public DateTime LastUpdated { get; set; } 
        /// <summary>
        /// Four user references (LastUserID, EnteredByID, AssignedToID and DespatchedByID) all look
        /// up the User table.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long LastUserID { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_ChargeZone", GUIDLookupTable = "ChargeZone", GUIDLookup = true)]
        public long ChargeZoneID { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_DeliveryRun", GUIDLookupTable = "DeliveryRun", GUIDLookup = true)]
        public long DeliveryRunID { get; set; } 
        [Field(Sync = true)]
        public DateTime DateEntered { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long EnteredByID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.SALESMAN", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long SalesmanID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.SALES_AREA", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long SalesAreaID { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType TaxExemptFlag { get; set; } 
        [Field(Sync = true)]
        public string TaxExempt { get; set; } = ""; 
        /// <summary>
        /// InvoiceID, CreditInvoiceID and ProFormaInvoiceID all point at FMS_InvoiceHeader; only
        /// CreditInvoiceID is marked Sync = false.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FMS_InvoiceHeader", GUIDLookupTable = "FMS_InvoiceHeader", GUIDLookup = true)]
        public long InvoiceID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.CARRIER", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long CarrierID { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType CreditStock { get; set; } = Enums.YesNoType.Yes; 
        [Field(Sync = true)]
        public Enums.YesNoType IsDirectInvoice { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType IsCreditNote { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_SalesOrder_Quote", GUIDLookupTable = "SalesOrder_Quote", GUIDLookup = true)]
        public long QuoteID { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_FMS_InvoiceHeader", GUIDLookupTable = "FMS_InvoiceHeader", GUIDLookup = true)]
        public long CreditInvoiceID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.CREDIT_REASON", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long CreditReasonID { get; set; }

        [Field(Sync = true)]
        public string Instructions { get; set; } = ""; 
        [Field(Sync = true)]
        public DateTime DespatchDate { get; set; } 
        [Field(Sync = true)]
        public DateTime InvoiceDate { get; set; } 
        [Field(Sync = true, DependantClass = "Param.TAX_TYPE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long TaxTypeID { get; set; } 
        /// <summary>
        /// This SalesOrderID on the order itself is marked Sync = false and carries no lookup
        /// settings.
        /// </summary>
        [Field(Sync = false)]
        public long SalesOrderID { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType AllowPartialBackorders { get; set; } = Enums.YesNoType.Yes; 
        [Field(Sync = true)]
        public Enums.YesNoType DeliveryRequired { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long AssignedToID { get; set; } 
        [Field(Sync = true)]
        public string Operator { get; set; } = ""; 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long DespatchedByID { get; set; } 

        [Field(Sync = true)]
        public string Notes { get; set; } = ""; 
        [Field(Sync = true)]
        public long NumField1 { get; set; } 
        [Field(Sync = true)]
        public long NumField2 { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType FlagField1 { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType FlagField2 { get; set; } 
        [Field(Sync = true)]
        public string ConsignmentReference { get; set; } = ""; 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_SalesOrderBulkSlip", GUIDLookupTable = "SalesOrderBulkSlip", GUIDLookup = true)]
        public long BulkPickSlipID { get; set; } 
        [Field(Sync = true)]
        public string TextField1 { get; set; } = ""; 
        [Field(Sync = true)]
        public string TextField2 { get; set; } = ""; 
        [Field(Sync = true)]
        public string TextField3 { get; set; } = ""; 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_TMS_Subcontractor", GUIDLookupTable = "TMS_Subcontractor", GUIDLookup = true)]
        public long SubcontractorID { get; set; } 
        [Field(Sync = true, DependantClass = "Param.TRANSPORT_MODE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long TransportModeID { get; set; }
        [Field(Sync = true)]
        public string ReceiverPort { get; set; } = ""; 
        [Field(Sync = true)]
        public decimal TotalCartons { get; set; } 
        [Field(Sync = true)]
        public string WeighbridgeDocket { get; set; } = ""; 
        [Field(Sync = true)]
        public Enums.YesNoType IsImported { get; set; } 
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_TYPE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long OrderTypeID { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookupTable = "WMS_Warehouse", GUIDLookup = true)]
        public long MFGWarehouseID { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FMS_InvoiceHeader", GUIDLookupTable = "FMS_InvoiceHeader", GUIDLookup = true)]
        public long ProFormaInvoiceID { get; set; }
        [Field(Sync = true)]
        public DateTime ExportedDate { get; set; } 
        [Field(Sync = true)]
        public DateTime OrderChangedDate { get; set; } 
        [Field(Sync = false)]
        public string ManCustomerName { get; set; } = ""; 
        [Field(Sync = false)]
        public string ManCustomerAddress { get; set; } = ""; 
        [Field(Sync = false)]
        public string ManCustomerContact { get; set; } = ""; 
     
        [Field(Sync = true)]
        public int MaxNumberUsed { get; set; } 
        [Field(Sync = true)]
        public string ExternalConsignmentNo { get; set; } = ""; 
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_SOURCE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long OrderSourceID { get; set; }
        [Field(Sync = true)]
        public long IncotermID { get; set; } 
        [Field(Sync = false)]
        public long IndentPurchaseOrderID { get; set; } 
        [Field(Sync = true)]
        public string ExternalID { get; set; } = ""; 
        [Field(Sync = true, DependantClass = "Param.CURRENCY_TYPE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long CurrencyID { get; set; } 
        /// <summary>
        /// ExchangeRate is a decimal with no initializer, so it is 0 until set.
        /// </summary>
        [Field(Sync = true)]
        public decimal ExchangeRate { get; set; }
        /// <summary>
        /// This Field attribute is separated from Reference by a blank line but still applies to
        /// it, together with the 100-character StringLength limit below.
        /// </summary>
        [Field(Sync = true)]

        [StringLength(100, ErrorMessage = "The {0} field has a maximum length of {1} characters.")]
        public string Reference { get; set; } = ""; 
        [Field(Sync = true)]
        public Enums.YesNoType AllowReceiptByCarton { get; set; } 
        [Field(Sync = true)]
        public DateTime ActualDespatchDate { get; set; } 
        [Field(Sync = false)]
        public long StockReOrderID { get; set; } 
        [Field(Sync = false)]
        public long WebUserID { get; set; } 
        [Field(Sync = false)]
        public Enums.YesNoType ManCustAddressFlag { get; set; } 


        //Added Fields
        [Field(Sync = false)]
        public cls_Debtor Customer { get; set; } = new cls_Debtor();

        /// <summary>
        /// Like Customer above, Prospect and DestinationAddress start as new empty objects rather
        /// than null, and Clone leaves all three shared between the original and the copy.
        /// </summary>
        [Field(Sync = false)]
        public cls_Prospect Prospect { get; set; } = new cls_Prospect();
        [Field(Sync = false)]
        public cls_Address DestinationAddress { get; set; } = new cls_Address();
        [Field(Sync = false)]
        public long TemplateID { get; set; } 
        [Field(Sync = true)]
        public string CarrierLabelFileName { get; set; } = ""; 
        [Field(Sync = true)]
        public int BoxNumber { get; set; } 
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_SOURCE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long SourceID { get; set; }
        [Field(Sync = true, DependantClass = "Param.SALES_ORDER_SERVICE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long ServiceID { get; set; }
        [Field(Sync = true, DependantClass = "Param.ORDER_LINES_TYPE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long OrderLinesTypeID { get; set; }
        [Field(Sync = true)]
        public decimal FreightCost { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType IsTransfer { get; set; } 


        /// <summary>
        /// From here down, every underscore-prefixed property is marked Sync = false and holds
        /// values kept only on the object.
        /// </summary>
        [Field(Sync = false)]
        public long _OriginalID { get; set; } 

        [Field(Sync = false)]
        public bool _CreateBackOrder { get; set; } = false;
        [Field(Sync = false)]
        public bool _WarehouseSingleBin { get; set; } = false;
        [Field(Sync = false)]
        public bool _WarehouseInStocktake { get; set; } = false;
        [Field(Sync = false)]
        public long _WarehouseDespatchLocationID { get; set; } 
        [Field(Sync = false)]
        public Enums.YesNoType _WarehouseRFFlag { get; set; } 

        [Field(Sync = false)]
        public long _CreditSalesOrderID { get; set; } 
        [Field(Sync = false)]
        public double _CreditInvoiceTotal { get; set; } 
        [Field(Sync = false)]
        public bool _HasRefreshed { get; set; } 
        [Field(Sync = false)]
        public long _OrigOperationalStatusID { get; set; } 
        [Field(Sync = false)]
        public bool _PrintPickingSlip { get; set; } 
        [Field(Sync = false)]
        public bool _PrintPickingSlipWeb { get; set; } 
        [Field(Sync = false)]
        public bool _IsQuote_Accepted { get; set; } 
        [Field(Sync = false)]
        public bool _HasFleetDetails { get; set; } 
        [Field(Sync = false)]
        public bool _BackOrdersNonFinancial { get; set; } 
        [Field(Sync = false)]
        public bool _FinanceDetails { get; set; } 

        /// <summary>
        /// _OrigLinesDespatched starts null and, being a reference, ends up shared between an order
        /// and its Clone.
        /// </summary>
        [Field(Sync = false)]
        public DataSet _OrigLinesDespatched { get; set; } 
        [Field(Sync = false)]
        public long _PromotionProductID { get; set; } 
        [Field(Sync = false)]
        public bool _UsePromotionPricing { get; set; } 
        [Field(Sync = false)]
        public long _SubcontractorZoneID { get; set; } 
        /// <summary>
        /// This is the factor GetTotalWeight multiplies the total volume by. At its default of 0
        /// the volume-based weight is 0, so the summed line weight is returned unchanged whenever
        /// that sum is not negative.
        /// </summary>
        [Field(Sync = false)]
        public decimal _decCubicConversionUnit { get; set; } 
        [Field(Sync = false)]
        public bool _CreateStockInWMS { get; set; } = false;
        [Field(Sync = false)]
        public long _WMSPrincipalID { get; set; } 
        [Field(Sync = false)]
        public bool _EditingInvoiced { get; set; } = false;
        [Field(Sync = false)]
        public long _PreferredManifestID { get; set; } = 0;
        [Field(Sync = false)]
        public List<cls_SignatureImage> SignatureImage { get; set; } = new List<cls_SignatureImage>();

        //Child Tables
        [Field(Sync = false)]
        public cls_SalesOrderLine[] SalesOrderLines { get; set; }
        /// <summary>
        /// SalesOrderLines and SalesOrderExtraCharges are fixed-size arrays, so adding or removing
        /// an entry means assigning a new array. GetTotalWeight, GetTotalVolume and Clone all read
        /// SalesOrderLines and rely on it not being null.
        /// </summary>
        [Field(Sync = false)]
        public cls_SalesOrderExtraCharge[] SalesOrderExtraCharges { get; set; } = Array.Empty<cls_SalesOrderExtraCharge>();
        [Field(Sync = false)]
        public List<cls_SalesOrderPackage> PackageLines { get; set; } = new List<cls_SalesOrderPackage>();

        //new fleet
        [Field(Sync = false)]
        public cls_Fleet Fleet { get; set; } = new cls_Fleet();
        //new finance 
        [Field(Sync = false)]
        public cls_FMS_CashReceiptsHeader DepositDetails { get; set; } = new cls_FMS_CashReceiptsHeader();

        //new wms
        [Field(Sync = false)]
        public List<cls_WMS_PalletTracking> PalletTrackingLines { get; set; } = new List<cls_WMS_PalletTracking>();

        //new template
        [Field(Sync = false)]
        public cls_SalesOrderTemplateSchedule TemplateSchedule { get; set; } = new cls_SalesOrderTemplateSchedule();

        [Field(Sync = false)]
        public List<cls_SalesOrderImportExceptions> SalesOrderImportExceptions { get; set; } = new List<cls_SalesOrderImportExceptions>();

       
        #region Constructor
        /// <summary>
        /// Runs after the property initializers and sets both child arrays to empty.
        /// SalesOrderLines has no initializer of its own, so without this it would start null, and
        /// Clone and the total methods would throw a NullReferenceException on a fresh order.
        /// </summary>
        public cls_SalesOrder()
        {
            SalesOrderLines = Array.Empty<cls_SalesOrderLine>();
            SalesOrderExtraCharges = Array.Empty<cls_SalesOrderExtraCharge>();
        }

        #endregion

        #region Other Functions

        /// <summary>
        /// Returns a copy whose child arrays and package and signature lists can be changed without
        /// touching this order, though the copy is not fully deep.
        /// </summary>
        public cls_SalesOrder Clone()
        {
            // MemberwiseClone copies every property. As a result, Customer, Prospect,
            // DestinationAddress, Fleet, DepositDetails, PalletTrackingLines, TemplateSchedule,
            // SalesOrderImportExceptions and _OrigLinesDespatched stay the same objects in both
            // orders.
            cls_SalesOrder f = (cls_SalesOrder)MemberwiseClone();
            // Array.Clone makes a new array holding the same line and extra-charge objects.
            // Replacing an element in the copy's array leaves this order alone, but editing a
            // shared line changes both.
            f.SalesOrderLines = (cls_SalesOrderLine[])SalesOrderLines.Clone();
            f.SalesOrderExtraCharges = (cls_SalesOrderExtraCharge[])SalesOrderExtraCharges.Clone();
            // Signature images and packages get new lists filled with each item's own Clone
            // result, so these items are not shared by reference the way the array elements are.
            f.SignatureImage = new List<cls_SignatureImage>();
            foreach (cls_SignatureImage p in SignatureImage)
            {
                f.SignatureImage.Add(p.Clone());
            }
            f.PackageLines = new List<cls_SalesOrderPackage>();
            foreach (cls_SalesOrderPackage b in PackageLines)
            {
                f.PackageLines.Add(b.Clone());
            }
            return f;
        }

        /// <summary>
        /// Returns the larger of the summed line weights and the volume-based weight. For example,
        /// lines weighing 40 and 25 give 65; a total volume of 0.5 with _decCubicConversionUnit of
        /// 250 gives 125; so 125 is returned.
        /// </summary>
        public decimal GetTotalWeight()
        {

            decimal decTotalWeight = 0;

            foreach (cls_SalesOrderLine objLine in SalesOrderLines)
            {
                // Null array slots and lines flagged _IsDeleted are skipped, so a line marked
                // deleted no longer adds to the total.
                if (objLine is not null)
                {
                    if (!objLine._IsDeleted)
                    {
                        decTotalWeight = decTotalWeight + objLine.TotalWeight;
                    }
                }
            }

            decimal decCubicConversionFactor = _decCubicConversionUnit;
            // GetTotalVolume walks the lines again with the same null and deleted checks, so both
            // measures cover the same set of lines.
            decimal decTotalVolume = GetTotalVolume();
            decimal decVolumeConversion = decCubicConversionFactor * decTotalVolume;

            // The comparison is strict, so on a tie the summed weight is kept, which is the same
            // value.
            if (decVolumeConversion > decTotalWeight)
            {
                decTotalWeight = decVolumeConversion;
            }

            return decTotalWeight;
        }
        /// <summary>
        /// Sums TotalVolume over non-null lines not flagged _IsDeleted; an empty array gives 0.
        /// </summary>
        public decimal GetTotalVolume()
        {
            decimal decTotalVolume = 0;

            foreach (cls_SalesOrderLine objLine in SalesOrderLines)
            {
                if (objLine is not null)
                {
                    if (!objLine._IsDeleted)
                    {
                        decTotalVolume = decTotalVolume + objLine.TotalVolume;
                    }
                }
            }

            return decTotalVolume;
        }
        #endregion

    }
}
