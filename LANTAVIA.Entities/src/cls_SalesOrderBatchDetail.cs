/*
 * Defines the synced record that ties a sales order line to one serial or batch of a product. It
 * holds ordered, shipped and picked quantities, the batch's use-by and manufacture dates, its
 * grade, and the warehouse batch-bin it came from. Field attributes mark which properties are
 * synced and which table each ID refers to, and every underscore-prefixed property is marked Sync
 * = false. Clone returns a memberwise copy.
 */
using static LANTAVIA.Entities.cls_Sync;
using System;

namespace LANTAVIA.Entities
{

    [Table("SalesOrderBatchDetail",IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]

    public class cls_SalesOrderBatchDetail:cls_Sync 
    {
        [Field(Sync = false)]
        public long ID { get; set; } 
        /// <summary>
        /// SalesOrderID and SalesOrderLineID both point back to the owner, so one detail belongs to
        /// one line of one order.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SalesOrder", GUIDLookupTable = "SalesOrder", GUIDLookup = true)]
        public long SalesOrderID { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SalesOrderLine", GUIDLookupTable = "SalesOrderLine", GUIDLookup = true)]
        public long SalesOrderLineID { get; set; } 
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookupTable = "Product", GUIDLookup = true)]
        public long ProductID { get; set; } 
        /// <summary>
        /// SerialBatchID is marked Sync = false while the SerialBatch text below is synced, so only
        /// the text form of the batch is marked for sync.
        /// </summary>
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_WMS_ProdWHBatch", GUIDLookupTable = "WMS_ProdWHBatch", GUIDLookup = true)]
        public long SerialBatchID { get; set; } 
        [Field(Sync = true)]
        public string SerialBatch { get; set; } = ""; 
        [Field(Sync = true)]
        public double QtyOrdered { get; set; } 
        [Field(Sync = true)]
        public double QtyShipped { get; set; } 
        [Field(Sync = true)]
        public DateTime UseByDate { get; set; } 
        [Field(Sync = true, DependantClass = "Param.PRODUCT_GRADE", GUIDLookupTable = "PARAM", GUIDLookup = true)]
        public long GradeID { get; set; } 
        [Field(Sync = true)]
        public DateTime MfgDate { get; set; } 
        /// <summary>
        /// Compare(Ignore = true) and the Field attribute after the blank line both apply to
        /// ProdWHBatchBinID, the only property here that sets IgnoreValidation.
        /// </summary>
        [Compare(Ignore = true)]

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_ProdWHBatchBin", GUIDLookupTable = "WMS_ProdWHBatchBin", GUIDLookup = true, IgnoreValidation = true)]
        public long ProdWHBatchBinID { get; set; } 
        [Field(Sync = true)]
        public double SOHQtyOrdered { get; set; } 
        [Field(Sync = true)]
        public double SOHQtyShipped { get; set; } 
        [Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_WMS_Package", GUIDLookupTable = "WMS_Package", GUIDLookup = true)]
        public long PackageID { get; set; } 
        [Field(Sync = true)]
        public double QtyPicked { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType PickedFlag { get; set; } 
        [Field(Sync = true)]
        public Enums.YesNoType ScannedFlag { get; set; } 

        [Field(Sync = false)]
        public string _GradeCode { get; set; } = ""; 

        [Field(Sync = false)]
        public long _BinLocationID { get; set; }
        [Field(Sync = false)]
        public long _OrigProdWHBatchBinID { get; set; }
        [Field(Sync = false)]
        public long _OrigPackageID { get; set; }
        [Field(Sync = false)]
        public decimal _OrigSOHQtyShipped { get; set; }

        /// <summary>
        /// Every property declared in this class is a value type or a string, so the memberwise
        /// copy shares no mutable state through them.
        /// </summary>
        public cls_SalesOrderBatchDetail Clone()
        {
            return (cls_SalesOrderBatchDetail)MemberwiseClone();
        }
    }
}
