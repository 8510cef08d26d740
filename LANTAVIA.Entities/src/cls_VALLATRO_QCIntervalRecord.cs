/*
 * Plain data record for a QC interval sheet on one batch card and question set, placed by
 * warehouse, work centre, shift and date, with an interval start time, length in minutes and
 * count, a finished product, and supervisor sign-off.
 */
namespace LANTAVIA.Entities {
    public class cls_VALLATRO_QCIntervalRecord {
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public long WorkCentreID { get; set; }
        public long ShiftID { get; set; }
        public DateTime AnswerDate { get; set; }
        public long BatchCardID { get; set; }
        public long QuestionSetID { get; set; }
        public int AnswerIndex { get; set; }
        /// <summary>
        /// Held as int here, while cls_VALLATRO_QAAnswer holds ReferenceType as long.
        /// </summary>
        public int ReferenceType { get; set; }
        public DateTime IntervalStartTime { get; set; }
        public int IntervalMinutes { get; set; }
        public int NumberOfIntervals { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long FinishedProductID { get; set; }
        public long SupervisorSignID { get; set; }
        public DateTime SupervisorSignDate { get; set; }
        /// <summary>
        /// _ProductID sits beside FinishedProductID; both are plain longs, and this class does
        /// nothing to link them.
        /// </summary>
        public long _ProductID { get; set; }

    } // END Class cls_VALLATRO_QCIntervalRecord
}
