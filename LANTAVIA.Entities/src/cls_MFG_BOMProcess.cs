/*
 * Represents one line of a bill-of-materials tree. ParentID, Level, TopLevel and SortingPosition
 * place the line, and OtherBOMID can point to another BOM. Quantity, size, stock and replenishment
 * fields describe the part. The underscore members hold looked-up descriptions, costs and edit
 * state such as new or deleted, and Clone returns a separate copy of the line.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_BOMProcess
    {
        #region Table fields
        public long ID { get; set; }
        public long BOMID { get; set; }
        public long OtherBOMID { get; set; }
        public string DrawingReference { get; set; } = "";
        public string OtherBOMName { get; set; } = "";
        public long ParentID { get; set; }
        public long StatusID { get; set; }
        public long TopLevel { get; set; }
        public long SortingPosition { get; set; }
        public long ProductID { get; set; }
        /// <summary>
        /// Quantities and dimensions here are decimal, while cls_MFG_Job keeps its quantities as
        /// double. Values moving between the two need an explicit conversion.
        /// </summary>
        public decimal Quantity { get; set; }
        public long UOMID { get; set; }
        public int Level { get; set; }
        public YesNoType DebitAssemblyOnly { get; set; }
        public long WorkCentreID { get; set; }
        public decimal UnitLength { get; set; }
        public decimal UnitWidth { get; set; }
        public decimal UnitCount { get; set; }
        public decimal SOHQuantity { get; set; }
        public int IsAddedProduct { get; set; }
        public int ReplaceProductID { get; set; }
        public long AppliedToSubJobID { get; set; }
        public long ExpectedBinID { get; set; }
        public decimal ExpectedQtyToPick { get; set; }
        public DateTime ExpectedStockDate { get; set; }
        public YesNoType ReplenIsManual { get; set; }
        public long ReplenishMethodID { get; set; }
        public decimal WastagePercentApplied { get; set; }
        public long OriginalProductID { get; set; }
        /// <summary>
        /// A second property, _SubstituteProductColourObjectID, sits among the calculated fields.
        /// This one is the table field.
        /// </summary>
        public long SubstituteProductColourObjectID { get; set; }
        public YesNoType ApplyProductGrainOrientation { get; set; }
        public long BOMProcessID { get; set; }
        #endregion
        #region Calculated fields
        public bool _IsNew { get; set; }
        public YesNoType _IsAddedBOM { get; set; }
        public bool _ParentDebitAssemblyOnly { get; set; }
        public bool _IsDeleted { get; set; }
        public long _OtherBOMNodeID { get; set; }
        public int _OtherBOMVersion { get; set; }
        public string _WorkCentreCode { get; set; } = "";
        public string _WorkCentreDescription { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public string _UOMDescription { get; set; } = "";
        public string _Description { get; set; } = "";
        public bool _HasChildren { get; set; }
        public YesNoType _ProductNonInventory { get; set; }
        public int _ProductMakeItem { get; set; }
        public int _ProductBuyItem { get; set; }
        public string _ProductCode { get; set; } = "";
        public string _ProductShortDesc { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public int _ParentMultiplier { get; set; }
        public long _SOH_UOMID { get; set; }
        public decimal _LastPurchaseCost { get; set; }
        public decimal _LastLabourCost { get; set; }
        public decimal _LastOverheadCost { get; set; }
        public decimal _LastMaterialCost { get; set; }
        public decimal _LastExternalProcCost { get; set; }
        public decimal _ProductWastagePercent { get; set; }
        public long _SubstituteProductColourObjectID { get; set; }
        public YesNoType _useMFGProductGrainOrientation { get; set; }
        #endregion

        #region Functions
        /// <summary>
        /// MemberwiseClone makes a shallow copy. Every member here is a value type, an enum or an
        /// immutable string, so the clone can be edited without touching the source. For example,
        /// setting Quantity on the clone from 2 to 5 leaves the original line at 2.
        /// </summary>
        public cls_MFG_BOMProcess Clone()
        {
            return (cls_MFG_BOMProcess)this.MemberwiseClone();
        }
        #endregion
    }
}
