/*
 * Holds one line of a formula: the product or other formula it uses, its quantity and unit, its
 * place in a tree through Level, ParentID and TopLevel, its sort position, and many
 * underscore-prefixed extras such as product codes, hazard details, costs and target amounts.
 * Clone gives a shallow copy of the line.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Ingredient or packaging line of a formula (VALLATRO_FormulaLine table).
    /// </summary>
    public class cls_VALLATRO_FormulaLine
    {
        public long ID { get; set; }
        public long FormulaID { get; set; }
        public YesNoType IsPackaging { get; set; }
        public YesNoType IsPrePack { get; set; }
        public int Level { get; set; }
        public YesNoType MixHeading { get; set; }
        public string MixName { get; set; } = "";
        /// <summary>
        /// OtherFormulaID and ProductID are separate longs; both default to 0.
        /// </summary>
        public long OtherFormulaID { get; set; }
        public long ParentID { get; set; }
        public long ParentProductID { get; set; }
        public long ProductID { get; set; }
        /// <summary>
        /// Quantity and _OrigQuantity are decimal, while _dTargetAmount and _UnitCost are double.
        /// </summary>
        public decimal Quantity { get; set; }
        public int SortingPosition { get; set; }
        public long TopLevel { get; set; }
        public long UOMID { get; set; }
        public string _CountryOfOrigin { get; set; } = "";
        public long _DefaultFormulaID { get; set; }
        public string _DGClassDesc { get; set; } = "";
        public double _dTargetAmount { get; set; }
        public string _EPGNumber { get; set; } = "";
        public string _FormulaCode { get; set; } = "";
        public string _HazChem { get; set; } = "";
        public bool _IsAddedFormula { get; set; }
        public bool _IsConsumable { get; set; }
        public bool _IsMakeItem { get; set; }
        /// <summary>
        /// _IsPrototypeFlag and _NonInventory use YesNoType, while the other underscore flags are
        /// plain bools.
        /// </summary>
        public YesNoType _IsPrototypeFlag { get; set; }
        public long _lTargetUOMID { get; set; }
        public YesNoType _NonInventory { get; set; }
        public long _OrigID { get; set; }
        public decimal _OrigQuantity { get; set; }
        public string _OtherFormulaCode { get; set; } = "";
        public string _OtherFormulaDesc { get; set; } = "";
        public int _OtherFormulaVersion { get; set; }
        public string _PackGroupDesc { get; set; } = "";
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _ProductShortDesc { get; set; } = "";
        public long _SOH_UOMID { get; set; }
        public decimal _SpecificGravity { get; set; }
        public long _Storage_UOMID { get; set; }
        public long _TraceabilityID { get; set; }
        public string _UNIDNumber { get; set; } = "";
        public double _UnitCost { get; set; }
        public string _UOMCode { get; set; } = "";
        public string _UOMDesc { get; set; } = "";
        public decimal _Wastage { get; set; }

        /// <summary>
        /// Returns a shallow copy; string members are shared but strings are immutable, and all
        /// other members are value types, so changing a field on the copy never changes the
        /// original.
        /// </summary>
        public cls_VALLATRO_FormulaLine Clone()
        {
            return (cls_VALLATRO_FormulaLine)this.MemberwiseClone();
        }
    }
}
