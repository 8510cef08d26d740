/*
 * Each line holds a copy of the question text next to both a text and a decimal answer slot. It
 * also keeps its question set line ID and number, a display order, and question IDs named for
 * spawning.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities {
    /// <summary>
    /// One answered question, linked to its header by VALLATRO_QAAnswerID.
    /// </summary>
    public class cls_VALLATRO_QAAnswerLine {
        public long ID { get; set; }
        public long VALLATRO_QAAnswerID { get; set; }
        public long QuestionSetLineID { get; set; }
        public long QuestionSetLineNo { get; set; }
        public long QuestionID { get; set; }
        public int AnswerType { get; set; }
        public string Question { get; set; } = "";
        public string AnswerText { get; set; } = "";
        public decimal AnswerNumber { get; set; }
        public long SpawnedFromQuestionID { get; set; }
        public int DisplayOrder { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Correct and incorrect are two separate int flags rather than one value, so each can be
        /// set on its own.
        /// </summary>
        public int IsCorrectFlag { get; set; }
        public int IsInCorrectFlag { get; set; }
        public long SpawnCorrectQuestionID { get; set; }
        public long SpawnIncorrectQuestionID { get; set; }
        /// <summary>
        /// _IsChanged uses YesNoType rather than bool, like the other yes/no fields in these
        /// entities.
        /// </summary>
        public YesNoType _IsChanged { get; set; }

    } // END Class cls_VALLATRO_QAAnswerLine
}
