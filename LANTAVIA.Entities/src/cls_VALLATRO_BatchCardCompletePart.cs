/*
 * Records one part-used entry tied to a batch completion, with its product, grade, dates, quantity
 * and serial batch, plus one working flag.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardCompletePart
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long BatchCompletionID { get; set; }
        public long BatchCardPartsUsedID { get; set; }
        public long ProductID { get; set; }
        public long GradeID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public double Quantity { get; set; }
        public string SerialBatch { get; set; } = "";
        public int IssueNo { get; set; }
        public string MixName { get; set; } = "";
        #endregion DAO data

        #region Computed Data
        public bool _AutoIssue { get; set; }

        #endregion

        /// <summary>
        /// MemberwiseClone is enough for an independent copy here because every field is a value
        /// type or a string.
        /// </summary>
        public cls_VALLATRO_BatchCardCompletePart Clone()
        {
            return (cls_VALLATRO_BatchCardCompletePart)MemberwiseClone();
        }
    }
}
