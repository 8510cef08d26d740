/*
 * Records one over-completion check for a batch card's used part: the completion, issued, required
 * and available quantities and the percentages, with who logged it and when.
 */
using LANTAVIA.Enums;
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardOverCompLog
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public DateTime DateLogged { get; set; }
        public long UserID { get; set; }
        public long BatchCardPartsUsedID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        /// <summary>
        /// Every quantity and percentage here is double, whereas UsedQty and PickedQty on the
        /// parts-used record are decimal.
        /// </summary>
        public double TotalCompletionQty { get; set; }
        public string SerialBatch { get; set; } = "";
        public double TotalIssued { get; set; }
        public double CompletionQty { get; set; }
        public double RequiredQty { get; set; }
        public double AvailableQty { get; set; }
        public double BatchOverCompPerc { get; set; }
        public double OverallPercOver { get; set; }
        public long UOMID { get; set; }
        public long ProductID { get; set; }
        #endregion DAO data

    }
}
