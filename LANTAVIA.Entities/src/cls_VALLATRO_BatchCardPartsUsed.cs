/*
 * Holds one part used on a batch card, described by product, grade, dates, serial batch, issue
 * number and mix name, with used and picked quantities.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardPartsUsed
    {
        #region DAO data
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long GradeID { get; set; }
        public long UOMID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public long BatchCardID { get; set; }
        public decimal UsedQty { get; set; }
        public decimal PickedQty { get; set; }
        public string SerialBatch { get; set; } = "";
        public int IssueNo { get; set; }
        public string MixName { get; set; } = "";

        #endregion DAO data

        #region Computed Data
        /// <summary>
        /// These flags sit outside the stored region and default to false.
        /// </summary>
        public bool _AutoIssue { get; set; }
        public bool _ReOrgBatchUse { get; set; }
        #endregion Computed Data
    }
}
