/*
 * Defines a coded question set for a reference type, with an external reference, active state,
 * audit fields, a default-for-type flag and a list of lines naming its questions.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_QA_QuestionSet
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public long ReferenceTypeID { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long ExternalReference { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// A plain bool, unlike Active, which uses YesNoType.
        /// </summary>
        public bool IsDefaultForType { get; set; }
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<cls_QA_QuestionSetLine> Lines { get; set; } = new List<cls_QA_QuestionSetLine>();
    }
}
