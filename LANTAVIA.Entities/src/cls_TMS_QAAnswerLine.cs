/*
 * Holds one answer within a cls_TMS_QAAnswer, linked by QAAnswerID: the question and its set line,
 * the question text, answer type, a text answer and a decimal answer, display order and audit
 * stamps.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_QAAnswerLine] table.
    /// </summary>
    public class cls_TMS_QAAnswerLine
    {
        public long ID { get; set; }
        public long QAAnswerID { get; set; }
        public long QuestionSetLineID { get; set; }
        public int QuestionSetLineNo { get; set; }
        public long SpawnedFromQuestionID { get; set; }
        public long QuestionID { get; set; }
        public string Question { get; set; } = "";
        public int AnswerType { get; set; }
        public string AnswerText { get; set; } = "";
        public decimal AnswerNumber { get; set; }
        public int DisplayOrder { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long AnswerReferenceID { get; set; }
        /// <summary>
        /// An int rather than a bool, starting at 0.
        /// </summary>
        public int _IsChanged { get; set; }
    }
}
