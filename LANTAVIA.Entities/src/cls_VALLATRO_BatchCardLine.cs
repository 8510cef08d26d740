/*
 * Holds one ingredient line of a batch card, with standard and actual quantities, stock
 * quantities, cost, packaging flags, wastage and target. It also carries product and unit text and
 * other lookup strings outside the stored region.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardLine
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long ProductID { get; set; }
        public double StdQuantity { get; set; }
        public long UOMID { get; set; }
        public double ActualQuantity { get; set; }
        public string Notes { get; set; } = "";
        public double SOHStdQuantity { get; set; }
        public double SOHActualQty { get; set; }
        public double ProductCost { get; set; }
        public string MixName { get; set; } = "";
        public double SOHStdQtyCompleted { get; set; }
        public YesNoType IsPackaging { get; set; }
        public YesNoType IsPrePack { get; set; }
        /// <summary>
        /// Wastage and TargetAmount are decimal while the quantity columns are double, so mixing
        /// them needs conversion.
        /// </summary>
        public decimal Wastage { get; set; }
        public decimal TargetAmount { get; set; }
        public long TargetUOMID { get; set; }
        #endregion DAO data

        #region Computed Data
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        public string _UOMDesc { get; set; } = "";
        public string _PackGroupDesc { get; set; } = "";
        public string _DGClassDesc { get; set; } = "";
        public string _UNIDNumber { get; set; } = "";
        public string _EPGNumber { get; set; } = "";
        public string _HazChem { get; set; } = "";
        public YesNoType _NonInventory { get; set; }
        public string _ProductShortDesc { get; set; } = "";
        /// <summary>
        /// _SOHConvQty is decimal but SOHStdQuantity and SOHActualQty are double.
        /// </summary>
        public decimal _SOHConvQty { get; set; }
        public long _SOH_UOMID { get; set; }
        public long _Storage_UOMID { get; set; }
        #endregion Computed Data

        /// <summary>
        /// A shallow MemberwiseClone is a full independent copy here because every field is a value
        /// type, an enum or a string. Adding a reference-type field would make copies share it.
        /// </summary>
        public cls_VALLATRO_BatchCardLine Clone()
        {
            return (cls_VALLATRO_BatchCardLine)MemberwiseClone();
        }
    }
}
