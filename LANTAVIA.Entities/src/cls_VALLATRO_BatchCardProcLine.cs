/*
 * Holds one procedure line of a batch card, with its number, type, text and referenced product or
 * comment, plus display values outside the stored region.
 */
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardProcLine
    {
        #region DAO data
        public long ID { get; set; }
        public int LineNumber { get; set; }
        public long LineTypeID { get; set; }
        public string Description { get; set; } = "";
        public string BlockText { get; set; } = "";
        public long ProductID { get; set; }
        public long CommentID { get; set; }
        public double Quantity { get; set; }
        public long BatchCardID { get; set; }
        #endregion DAO data

        #region Computed Data
        /// <summary>
        /// The heading flag, issue number and version number default to false and 0 until set.
        /// </summary>
        public bool _IsHeadingLine { get; set; }
        public int _IssueNo { get; set; }

        public string _ReferenceCode { get; set; } = "";
        public string _ReferenceDesc { get; set; } = "";
        public string _DisplayBlockText { get; set; } = "";
        public int _VersionNo { get; set; }
        #endregion Computed Data
    }
}
