/*
 * Plain data record for one positive release: a product with manufacture and use-by dates, a
 * customer, yes/no printed and released flags, and entry and update audit fields.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities {
    public class cls_VALLATRO_PositiveReleaseHeader {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public DateTime MfgDate { get; set; }
        public DateTime UseByDate { get; set; }
        public long CustomerID { get; set; }
        public YesNoType Printed { get; set; }
        public YesNoType Released { get; set; }
        public DateTime EnteredDate { get; set; }
        public long EnteredByID { get; set; }
        public DateTime LastUpdatedDate { get; set; }
        public long LastUpdatedByID { get; set; }
        /// <summary>
        /// Notes has no initializer, so it stays null until set, unlike the two strings below.
        /// </summary>
        public string Notes { get; set; }
        public string SerialBatch { get; set; } = "";
        public string CustomerOrderNo { get; set; } = "";

    } // END Class cls_VALLATRO_PositiveReleaseHeader
}
