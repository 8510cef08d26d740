/*
 * Holds one material row used by a batch card, with quantity, stock quantity, cost, a line type
 * kept as a plain int, and lookup text outside the stored region.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    /// <summary>
    /// Unlike the line and completion classes, this class has no Clone, so copies have to be made
    /// field by field.
    /// </summary>
    public class cls_VALLATRO_BatchCardMaterial
    {
        #region DAO data
        public long ID { get; set; }
        public long ProductID { get; set; }
        public double Quantity { get; set; }
        public long UOMID { get; set; }
        public string Notes { get; set; } = "";
        public long BatchCardID { get; set; }
        /// <summary>
        /// LineType is an int with no enum here, so its values are set and checked as raw numbers.
        /// </summary>
        public int LineType { get; set; }
        public double SOHQuantity { get; set; }
        public double ProductCost { get; set; }
        #endregion DAO data

        #region Computer data
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public string _UOMDesc { get; set; } = "";
        public string _PackGroupDesc { get; set; } = "";
        public string _DGClassDesc { get; set; } = "";
        public string _UNIDNumber { get; set; } = "";
        public string _EPGNumber { get; set; } = "";
        public string _HazChem { get; set; } = "";
        public string _ProductShortDesc { get; set; } = "";
        public YesNoType _NonInventory { get; set; }
        public decimal _Wastage { get; set; }

        /// <summary>
        /// Used primarily when backingout manual labour/warehouse charge completions
        /// </summary>
        public long _TraceabilityID { get; set; }
        /// <summary>
        /// Decimal, while SOHQuantity above is double.
        /// </summary>
        public decimal _SOHConvQty { get; set; }
        #endregion Computer data
    }
}
