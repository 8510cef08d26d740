/*
 * Holds one purchase order line: the product, quantities ordered, confirmed, received and
 * back-ordered alongside their SOH figures, dates, costs in order and local amounts, tax, excise,
 * discount, import duty and freight, plus its batch detail rows and lab tests. The Table and Field
 * attributes declare the PurchaseOrderLine table and, for each member, a Sync flag and, on keys,
 * GUID lookup settings naming a lookup table and dependent class. Clone builds a copy whose batch
 * detail rows are fresh clones, while its lab test list is new but holds the same lab test
 * objects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static LANTAVIA.Entities.cls_Sync;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("PurchaseOrderLine", SyncType = "LANTAVIA.Entities.cls_Sync", IsSync = true)]
    public class cls_PurchaseOrderLine : cls_Sync
    {
        [Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// As on the batch detail row, PurchaseOrderID is the only key in this class with
        /// UseParentFilter set.
        /// </summary>
        [Field(Sync = true , DependantClass = "LANTAVIA.Entities.cls_PurchaseOrder", GUIDLookup = true , GUIDLookupTable = "PurchaseOrder", UseParentFilter = true)]
        public long PurchaseOrderID { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true , GUIDLookupTable = "Product")]
        public long ProductID { get; set; }
        [Field(Sync = true)]
        public double QtyOrdered { get; set; }
        /// <summary>
        /// ProductUOMID looks up in the ProdAltUOM table, not in PARAM like the tax, status and
        /// other parameter keys here.
        /// </summary>
        [Field(Sync = true, GUIDLookup = true , GUIDLookupTable = "ProdAltUOM", DependantClass = "LANTAVIA.Entities.cls_ProdAltUOM")]
        public long ProductUOMID { get; set; }
        [Field(Sync = true)]
        public double SOHQtyOrdered { get; set; }
        [Field(Sync = true)]
        public double QtyConfirmed { get; set; }
        [Field(Sync = true)]
        public double SOHQtyConfirmed { get; set; }
        [Field(Sync = true)]
        public double QtyReceived { get; set; }
        [Field(Sync = true)]
        public double SOHQtyReceived { get; set; }
        [Field(Sync = true)]
        public String Notes { get; set; } = "";
        [Field(Sync = true)]
        public DateTime OriginalDate { get; set; }
        [Field(Sync = true)]
        public DateTime ShippingDate { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PURCHASE_ORDER_LINE_STATUS")]
        public long LineStatusID { get; set; }
        [Field(Sync = true)]
        public DateTime ETADate { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PURCHASE_CATEGORY")]
        public long PurchaseCategoryID { get; set; }
        /// <summary>
        /// CustomerOrderID, ManufactJobID, JobExtMovementID, BatchCardID, PurchaseRequestLineID and
        /// ServiceJobID all carry GUID lookup settings but are marked Sync = false. SalesOrderID
        /// points at the same SalesOrder table as CustomerOrderID and is marked Sync = true.
        /// </summary>
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_SalesOrder", GUIDLookup = true, GUIDLookupTable = "SalesOrder")]
        public long CustomerOrderID { get; set; }
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_MFG_Job", GUIDLookup = true, GUIDLookupTable = "MFG_Job")]
        public long ManufactJobID { get; set; }
        [Field(Sync = true)]
        public double UnitCost { get; set; }
        [Field(Sync = true)]
        public double OrigUnitCost { get; set; }
        /// <summary>
        /// OrigPurchaseOrderLineID points back at another row of this same PurchaseOrderLine table.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_PurchaseOrderLine", GUIDLookup = true, GUIDLookupTable = "PurchaseOrderLine")]
        public long OrigPurchaseOrderLineID { get; set; }
        [Field(Sync = true)]
        public double LineExtendedCost { get; set; }
        [Field(Sync = true)]
        public double Tax { get; set; }
        [Field(Sync = true)]
        public double LineTotal { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.TAX")]
        public long TaxID { get; set; }
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_MFG_JobExtMovement", GUIDLookup = true, GUIDLookupTable = "MFG_JobExtMovement")]
        public long JobExtMovementID { get; set; }
        [Field(Sync = true)]
        public double LocalUnitCost { get; set; }
        [Field(Sync = true)]
        public double LocalExtendedCost { get; set; }
        [Field(Sync = true)]
        public double QtyBackOrder { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.EXCISE_DUTY")]
        public long ExciseID { get; set; }
        [Field(Sync = true)]
        public double ExciseUnit { get; set; }
        [Field(Sync = true)]
        public double ExciseRate { get; set; }
        /// <summary>
        /// ManualPrice is a YesNoType here, while the lab test's ManualPrice is an int, so moving
        /// the flag between them needs a cast.
        /// </summary>
        [Field(Sync = true)]
        public YesNoType ManualPrice { get; set; }
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_VALLATRO_BatchCard", GUIDLookup = true, GUIDLookupTable = "VALLATRO_BatchCard")]
        public long BatchCardID { get; set; }
        [Field(Sync = true , DependantClass = "cls_PromotionPrice", GUIDLookup =true, GUIDLookupTable ="PromotionPrice") ]
        public long PromotionPriceID { get; set; }
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_PurchaseRequestLine", GUIDLookup = true, GUIDLookupTable = "PurchaseRequestLine")]
        public long PurchaseRequestLineID { get; set; }
        [Field(Sync = true)]
        public double PromoDiscValue { get; set; }
        [Field(Sync = true)]
        public double CurrentStockOnHand { get; set; }
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_TMS_ServiceJob", GUIDLookup = true, GUIDLookupTable = "TMS_ServiceJob")]
        public long ServiceJobID { get; set; }
        /// <summary>
        /// LocalLandedUnitCost and WarehouseStockOnHand are decimal, like _UOMConvQty and
        /// _BuyExchangeRate further down, while the other costs and quantities are double. C#
        /// requires an explicit cast to mix them in one expression.
        /// </summary>
        [Field(Sync = true)]
        public decimal LocalLandedUnitCost { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SalesOrder", GUIDLookup = true, GUIDLookupTable = "SalesOrder")]
        public long SalesOrderID { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PACKAGE_TYPE")]
        public long PackageTypeID { get; set; }
        [Field(Sync = true)]
        public double ImportDutyPct { get; set; }
        [Field(Sync = true)]
        public double PurchaseFreightPct { get; set; }
        [Field(Sync = true)]
        public double ImportDutyAmtLocal { get; set; }
        [Field(Sync = true)]
        public double PurchaseFreightAmtLocal { get; set; }
        [Field(Sync = true)]
        public string LineNumber { get; set; } = "";
        [Field(Sync = true)]
        public YesNoType SpecialPriceFlag { get; set; }
        [Field(Sync = true)]
        public double DiscountAmount { get; set; }
        [Field(Sync = true)]
        public double DiscountPerc { get; set; }
        [Field(Sync = true)]
        public double DiscountedUnitCost { get; set; }
        [Field(Sync = true)]
        public String ProductDesc { get; set; } = "";
        [Field(Sync = true)]
        public decimal WarehouseStockOnHand { get; set; }
        /// <summary>
        /// The properties from here down are all marked Sync = false, including BatchDetailLines,
        /// Batched and PurchaseOrderLabTest.
        /// </summary>
        [Field(Sync = false)]
        public String _ProductCode { get; set; }
        [Field(Sync = false)]
        public String _ProductDescription { get; set; }
        [Field(Sync = false)]
        public long _TraceabilityID { get; set; }
        [Field(Sync = false)]
        public long _ProductGroupID { get; set; }
        [Field(Sync = false)]
        public double _TaxPercentage { get; set; }
        [Field(Sync = false)]
        public int _NonInventory { get; set; }
        [Field(Sync = false)]
        public long _UOMID { get; set; }
        [Field(Sync = false)]
        public decimal _UOMConvQty { get; set; }
        [Field(Sync = false)]
        public decimal _BuyExchangeRate { get; set; }
        [Field(Sync = false)]
        public double _MinQtyOrdered { get; set; }
        [Field(Sync = false)]
        public double _OrderMultiple { get; set; }
        [Field(Sync = false)]
        public double _LeadtTime { get; set; }
        [Field(Sync = false)]
        public decimal _RequiredQty { get; set; }
        /// <summary>
        /// _IsDeleted starts false. Clone copies it, so a clone of a line marked deleted is marked
        /// deleted too.
        /// </summary>
        [Field(Sync = false)]
        public bool _IsDeleted { get; set; } = false;
        [Field(Sync = false)]
        public long _BinLocationID { get; set; }
        [Field(Sync = false)]
        public YesNoType _COARequired { get; set; }
        [Field(Sync = false)]
        public YesNoType _MandQARelease { get; set; }
        [Field(Sync = false)]
        public bool _IsLabTestPurchaseOrder { get; set; }
        [Field(Sync = false)]
        public bool _bIsCompleted { get; set; }
        [Field(Sync = false)]
        public decimal _TaxPct { get; set; }
        [Field(Sync = false)]
        public long _OrderTypeID { get; set; }
        /// <summary>
        /// BatchDetailLines starts empty, so a new line reports Batched as false until a batch
        /// detail is added.
        /// </summary>
        [Field(Sync = false)]
        public List<cls_PurchaseOrderBatchDetail> BatchDetailLines { get; set; } = new List<cls_PurchaseOrderBatchDetail>();
        /// <summary>
        /// A line is batched when it holds batch detail lines.
        /// </summary>
        [Field(Sync = false)]
        public bool Batched => BatchDetailLines.Count > 0;
        /// <summary>
        /// The lab test list starts empty. Clone gives the copy a new list that holds the same lab
        /// test objects.
        /// </summary>
        [Field(Sync = false)]
        public List<cls_PurchaseOrderLabTest> PurchaseOrderLabTest { get; set; } = new List<cls_PurchaseOrderLabTest>();
        /// <summary>
        /// _OrigQtyReceived is decimal here but double on the batch detail row, so copying one into
        /// the other needs a cast.
        /// </summary>
        [Field(Sync = false)]
        public decimal _OrigQtyReceived { get; set; }
        [Field(Sync = false)]
        public String _ProductUOMCode { get; set; } = "";
        /// <summary>
        /// MemberwiseClone leaves both lists shared with this line, so each list is replaced. Batch
        /// details are cloned one by one, each with its own answer list, so edits to the copy's
        /// batch rows do not reach this line. Lab tests get only a new list: ToArray copies
        /// references, so editing a lab test on the copy changes it here too, while adding or
        /// removing lab tests does not. For two batch details and one lab test, the copy holds two
        /// new batch objects and the same lab test object.
        /// </summary>
        public cls_PurchaseOrderLine Clone()
        {
            cls_PurchaseOrderLine f = (cls_PurchaseOrderLine)this.MemberwiseClone();
            
            var item = BatchDetailLines.GetEnumerator();
            f.BatchDetailLines = new List<cls_PurchaseOrderBatchDetail>();
            while (item.MoveNext())
            {
                f.BatchDetailLines.Add(item.Current.Clone());
            }
            

            f.PurchaseOrderLabTest = new List<cls_PurchaseOrderLabTest>();
            f.PurchaseOrderLabTest.AddRange(PurchaseOrderLabTest.ToArray());

            return f;
        }
    }
}
