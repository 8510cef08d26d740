/*
 * Defines a coded, named property set with active state, audit fields and a list of lines, each
 * line pointing at a master property.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_QA_PropertySet
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        /// <summary>
        /// Starts as an empty list, so lines can be added straight away.
        /// </summary>
        public List<cls_QA_PropertySetLine> Lines { get; set; } = new List<cls_QA_PropertySetLine>();
    }
}
