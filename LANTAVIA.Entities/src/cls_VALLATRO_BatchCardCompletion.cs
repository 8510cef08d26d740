/*
 * Holds one batch completion row and the list of parts recorded against it, plus working values
 * outside the stored region. Clone gives a copy whose parts list can be changed without touching
 * the source.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardCompletion
    {
        #region DAO data
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public long WorkCentreID { get; set; }
        public long ProductID { get; set; }
        public long UOMID { get; set; }
        public double EstimatedQty { get; set; }
        public double ActualQty { get; set; }
        public long BatchCardID { get; set; }
        public long ShiftID { get; set; }
        public double ProductCost { get; set; }
        public DateTime CompletionDate { get; set; }
        public YesNoType IsReversed { get; set; }
        public long ReverseCompletionID { get; set; }
        public string SerialBatch { get; set; } = "";
        public long PackageNumberID { get; set; }
        public DateTime UseByDate { get; set; }
        public long GradeID { get; set; }
        public long PackageDetailImportID { get; set; }
        #endregion DAO data

        #region Computed Data
        /// <summary>
        /// Starts as an empty list; Clone relies on it being non-null because it reads Count.
        /// </summary>
        public List<cls_VALLATRO_BatchCardCompletePart> CompletionParts { get; set; } = [];
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public double _SOHConvQty { get; set; }
        public string _WarehouseCode { get; set; } = "";
        public long _SOH_UOMID { get; set; }
        public string _UOMCode { get; set; } = "";
        public string _PackageNo { get; set; } = "";
        public string _PackageBarcode { get; set; } = "";
        public long _TraceabilityID { get; set; }
        public YesNoType _NonSaleableItem { get; set; }
        public double _BaseUOMConvQty { get; set; }
        /// <summary>
        /// Separate from ActualQty, so ActualQty can change while this keeps whatever was stored in
        /// it.
        /// </summary>
        public double _OrigActualQty { get; set; }
        public bool _IsDeleted { get; set; }
        public long _OrigPackageNumberID { get; set; }
        public long _OrigGradeID { get; set; }
        public long _PackageID { get; set; }
        public YesNoType _LineChanged { get; set; }
        #endregion Computed Data
        /// <summary>
        /// MemberwiseClone alone would leave both objects sharing one CompletionParts list, so the
        /// list is rebuilt below.
        /// </summary>
        public cls_VALLATRO_BatchCardCompletion Clone()
        {
            cls_VALLATRO_BatchCardCompletion f = (cls_VALLATRO_BatchCardCompletion)MemberwiseClone();

            // # Completion Parts
            f.CompletionParts = [];
            // Each part is cloned with its own Clone, so edits to a copied part do not reach the
            // original. All other fields are value types or strings and need no extra work.
            for (int x = 0; x < CompletionParts.Count; x++)
                f.CompletionParts.Add(CompletionParts[x].Clone());

            return f;
        }
    }
}
