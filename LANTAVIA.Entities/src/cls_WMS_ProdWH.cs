/*
 * Holds the per-warehouse settings and stock figures for one product of one principal, for the
 * WMS_ProdWH table. The stock and order quantities are marked Sync = false. Stock levels, order
 * rules, dates, bin choices, grading and reserve figures and forecast use are marked Sync = true.
 * An array of bin ranges and several code and description strings sit alongside. Clone returns a
 * copy that has its own BinRanges array, but the range objects inside it are shared.
 */
using System;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("WMS_ProdWH", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_WMS_ProdWH : cls_Sync, ICloneable
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
        public Int64 PrincipalID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 ProductID { get; set; }

        /// <summary>
        /// FilterName = "WarehouseId" appears only on warehouse references. The principal and
        /// product references have no filter name.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
        public Int64 WarehouseID { get; set; }

        /// <summary>
        /// This group of quantity fields, including the MFG and forecast variants, is marked Sync =
        /// false, unlike the stock-level settings that follow.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public double SOHQty { get; set; }

        [cls_Sync.Field(Sync = false)]
        public double CommittedQty { get; set; }

        // Manufactured committed qty
        [cls_Sync.Field(Sync = false)]
        public double MFGCommittedQty { get; set; }

        // Forecast committed qty
        [cls_Sync.Field(Sync = false)]
        public double FcstCommittedQty { get; set; }

        [cls_Sync.Field(Sync = false)]
        public double OnOrderQty { get; set; }

        // Manufacture on order qty
        [cls_Sync.Field(Sync = false)]
        public double MFGOnOrderQty { get; set; }

        // Forecast on order qty
        [cls_Sync.Field(Sync = false)]
        public double FcstOnOrderQty { get; set; }

        [cls_Sync.Field(Sync = false)]
        public double InTransitQty { get; set; }

        /// <summary>
        /// The stock levels and order rules are doubles, while the grading and reserve quantities
        /// further down are decimals, so combining them needs an explicit conversion.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public double MinStockLevel { get; set; }

        // Min Stock Level Days
        [cls_Sync.Field(Sync = true)]
        public double MinStockLevelDays { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double MaxStockLevel { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime DateCreated { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime DateLastMovement { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime DateLastStocktake { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double MinOrderQty { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double OrderMultiple { get; set; }

        [cls_Sync.Field(Sync = true)]
        public Int64 LeadTime { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        /// <summary>
        /// Both this and ReceiptBinLocationID use the same bin location lookup. Each is a separate
        /// field, and nothing here keeps them in step.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")]
        public Int64 BinLocationID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double StocktakeQty { get; set; }

        // Work in Progress Quantity
        [cls_Sync.Field(Sync = true)]
        public double WIPQty { get; set; }

        //min volume of a product to be put in a bulk location
        [cls_Sync.Field(Sync = true)]
        public decimal BinMinCapacity { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType UseDefaultBinOnly { get; set; }

        // Bin Location to receive the product into
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")]
        public Int64 ReceiptBinLocationID { get; set; }

        /// <summary>
        /// New instances start as active unless a caller sets this otherwise.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;

        // Quantity available for grading
        [cls_Sync.Field(Sync = true)]
        public Decimal GradedSOHQty { get; set; }

        // Reserved Quantity of Goods
        [cls_Sync.Field(Sync = true)]
        public Decimal ReservedQty { get; set; }

        // Qty of Reserved Goods set aside for Grading Process
        [cls_Sync.Field(Sync = true)]
        public Decimal GradedReservedQty { get; set; }

        /// <summary>
        /// BinStorageType is a plain int defaulting to 0, with no lookup attributes.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int BinStorageType { get; set; } = 0;

        [cls_Sync.Field(Sync = true)]
        // Forecast average daily use MFG
        public Decimal FcstAvgDailyUseMFG { get; set; } = 0;

        [cls_Sync.Field(Sync = true)]
        // Forecast average daily use Sales
        public Decimal FcstAvgDailyUseSales { get; set; } = 0;

        /// <summary>
        /// Unlike the other IDs, this one has no DependantClass or GUID lookup settings, and it
        /// defaults to 0.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public Int64 CycleCountCategoryID { get; set; } = 0;

        /// <summary>
        /// Kept beside BinLocationID and marked Sync = false. Nothing in this class sets it.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public Int64 _OrigBinLocationID { get; set; } = 0;


        /// <summary>
        /// BinRanges defaults to an empty array rather than null, so a new instance can be iterated
        /// without a null check. A caller can still assign null, which Clone handles.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_WMS_ProdWHBinRange[] BinRanges { get; set; } = new cls_WMS_ProdWHBinRange[] { };


        [cls_Sync.Field(Sync = false)]
        public string _PrincipalCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _PrincipalDescription { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _ProductCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _ProductDescription { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _WarehouseCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _WarehouseDescription { get; set; } = "";

        /// <summary>
        /// Defaults to -1, while the other IDs here default to 0.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public Int64 _ProductCustomerID { get; set; } = -1;

        /// <summary>
        /// MemberwiseClone copies every property, so strings, numbers and dates in the copy are
        /// independent. The array reference, however, would still point at the same array as the
        /// original.
        /// </summary>
        public object Clone()
        {
            cls_WMS_ProdWH t = (cls_WMS_ProdWH)this.MemberwiseClone();

            // When BinRanges is null, the copy keeps the null it got from MemberwiseClone.
            if (this.BinRanges != null)
            {
                // Array.Clone makes a new array holding the same range objects. Replacing or
                // adding slots in the copy leaves the original alone, but editing a range's fields
                // through the copy also changes it in the original.
                t.BinRanges = (cls_WMS_ProdWHBinRange[])this.BinRanges.Clone();
            }


            return t;
        }
    }

}
