/*
 * Stores property values for one product from one supplier, keyed by serial or batch with
 * manufacture and use-by dates, plus active state, audit fields and a list of value lines.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_QA_PropertyValue
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long SupplierID { get; set; }
        public string Serial_Batch { get; set; } = "";
        public DateTime MfgDate { get; set; }
        public DateTime UseByDate { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Starts as an empty list; each line has a PropertyValueID field for its header.
        /// </summary>
        public List<cls_QA_PropertyValueLine> Lines { get; set; } = new List<cls_QA_PropertyValueLine>();
    }
}
