/*
 * Describes one master property definition: its section and category, name, description, value
 * type, example value, required flag, display order, unit type, short description and audit
 * fields.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_QA_MasterProperties
    {
        public long ID { get; set; }
        public long SectionPID { get; set; }
        public long CategoryPID { get; set; }
        public string SectionText { get; set; } = "";
        public string CategoryText { get; set; } = "";
        public string Property { get; set; } = "";
        public string Description { get; set; } = "";
        public long ValueTypePID { get; set; }
        public string ExampleTextValue { get; set; } = "";
        /// <summary>
        /// An int flag, not the YesNoType used for Active.
        /// </summary>
        public int ValueRequiredFlag { get; set; }
        /// <summary>
        /// A double, unlike the int DisplayOrder on cls_QA_PropertySetLine, so fractional orders
        /// such as 1.5 fit.
        /// </summary>
        public double DisplayOrder { get; set; }
        /// <summary>
        /// New instances start active.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public string ShortDesc { get; set; } = "";
        public long UnitTypeID { get; set; }

    }
}
