/*
 * Plain data record heading one set of QA answers: it places them by warehouse, work centre,
 * shift, date, batch card, product and equipment, and ties them to a question set and a positive
 * release header by ID.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities {
    public class cls_VALLATRO_QAAnswer {
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public long WorkCentreID { get; set; }
        public long ShiftID { get; set; }
        public DateTime AnswerDate { get; set; }
        public long BatchCardID { get; set; }
        public long ProductID { get; set; }
        public long EquipmentID { get; set; }
        public long PositiveReleaseHeaderID { get; set; }
        public long ReferenceType { get; set; }
        public long QuestionSetID { get; set; }
        public int AnswerIndex { get; set; }
        public YesNoType AllAnswersAcceptable { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Supervisor sign-off is kept apart from the entered and updated audit pair.
        /// </summary>
        public long SupervisorSignID { get; set; }
        public DateTime SupervisorSignDate { get; set; }

    } // END Class cls_VALLATRO_QAAnswer
}
