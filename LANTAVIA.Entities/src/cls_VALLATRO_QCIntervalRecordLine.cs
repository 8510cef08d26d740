/*
 * Plain data record for one question row of a QC interval sheet, holding one reading and one
 * changed flag per interval column.
 */
namespace LANTAVIA.Entities {
    public class cls_VALLATRO_QCIntervalRecordLine {
        public long ID { get; set; }
        public long VALLATRO_QCIntervalRecordID { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long QuestionSetLineID { get; set; }
        public int QuestionSetLineNo { get; set; }
        public long QuestionID { get; set; }
        public string Question { get; set; }
        public const int kiNumberIntervalColumns = 24;
        /// <summary>
        /// Both arrays have kiNumberIntervalColumns + 1 = 25 slots, so indexes 0 to 24 are valid.
        /// Readings start null and flags start false.
        /// </summary>
        public clsQCReading[] atypInterval { get; set; } = new clsQCReading[kiNumberIntervalColumns + 1];
        public bool[] _abValueChanged { get; set; } = new bool[kiNumberIntervalColumns + 1];

        public class clsQCReading {
            public string Text { get; set; }
        }

    } // END Class cls_VALLATRO_QCIntervalRecordLine
}
