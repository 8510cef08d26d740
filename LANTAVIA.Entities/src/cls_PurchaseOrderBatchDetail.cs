/*
 * Describes one batch or serial split of a purchase order line: its ordered, confirmed, received
 * and back-ordered quantities, use-by and manufacturing dates, grade, bin location and unit cost.
 * The Table attribute names the PurchaseOrderBatchDetail table with IsSync set. Each member's
 * Field attribute gives its Sync flag and, for keys, GUID lookup settings. ID, the
 * underscore-prefixed members and PurchaseOrderAnswers are marked Sync = false. Clone copies the
 * row and gives the copy its own answer list.
 */
using static LANTAVIA.Entities.cls_Sync;
using System;
using System.Collections.Generic;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("PurchaseOrderBatchDetail", SyncType = "LANTAVIA.Entities.cls_Sync", IsSync = true)]
    public class cls_PurchaseOrderBatchDetail : cls_Sync
    {
        [Field(Sync = false)]
        public long ID { get; set; }          
        /// <summary>
        /// PurchaseOrderID is the only key in this class with UseParentFilter set;
        /// PurchaseOrderLineID does not have it.
        /// </summary>
        [Field(DependantClass = "LANTAVIA.Entities.cls_PurchaseOrder", Sync = true, GUIDLookup = true , GUIDLookupTable = "PurchaseOrder", UseParentFilter = true)]
        public long PurchaseOrderID { get; set; }
        [Field(DependantClass = "LANTAVIA.Entities.cls_PurchaseOrderLine", Sync = true, GUIDLookup = true, GUIDLookupTable = "PurchaseOrderLine")]
        public long PurchaseOrderLineID { get; set; }
        [Field(Sync = true)]
        public double QtyOrdered { get; set; }
        [Field(Sync = true)]
        public double SOHQtyOrdered { get; set; }
        [Field(Sync = true)]
        public double QtyReceived { get; set; }
        [Field(Sync = true)]
        public double SOHQtyReceived;
        [Field(Sync = true)]
        public String SerialBatch { get; set; } = "";
        [Field(Sync = true)]
        public DateTime UseByDate { get; set; }
        [Field(Sync = true)]
        public DateTime MfgDate { get; set; }
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass ="Param.PRODUCT_GRADE")]
        public long GradeID { get; set; }
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")]
        public long BinLocationID { get; set; }
        [Field(Sync = true)]
        public double QtyBackOrder { get; set; }
        [Field(Sync = true)]
        public double QtyConfirmed { get; set; }
        [Field(Sync = true)]
        public double SOHQtyConfirmed { get; set; }
        [Field(Sync = true)]
        public String Notes { get; set; } = "";
        [Field(Sync = true)]
        public double UnitCost { get; set; }
        [Field(Sync = true)]
        public double PDAQtyReceived { get; set; }
        /// <summary>
        /// Clone copies this reference as it is, so a clone and its source point at the same
        /// original batch line object.
        /// </summary>
        [Field(Sync = false)]
        public cls_PurchaseOrderBatchDetail _OrigBatchLine { get; set; }
        [Field(Sync = false)]
        public double _OrigQtyReceived { get; set; }
        [Field(Sync = false)]
        public List<cls_PurchaseOrderAnswer> PurchaseOrderAnswers { get; set; }= new List<cls_PurchaseOrderAnswer>();
        [Field(Sync = false)]
        public YesNoType _COARequired { get; set; }
        [Field(Sync = false)]
        public YesNoType _MandQARelease { get; set; } 

        /// <summary>
        /// MemberwiseClone leaves reference members shared, so the answer list is rebuilt from each
        /// answer's own Clone. The copy can then add or remove answers without touching this row's
        /// list. With three answers the copy gets a new list of three cloned answers; with none it
        /// gets an empty list. A null PurchaseOrderAnswers makes GetEnumerator throw.
        /// </summary>
        public cls_PurchaseOrderBatchDetail Clone()
        {
            cls_PurchaseOrderBatchDetail f = (cls_PurchaseOrderBatchDetail)this.MemberwiseClone();

            var item = PurchaseOrderAnswers.GetEnumerator();
            f.PurchaseOrderAnswers = new List<cls_PurchaseOrderAnswer>();
            while (item.MoveNext())
            {
                f.PurchaseOrderAnswers.Add(item.Current.Clone());
            }

            return f;
        }
    }
}
