/*
 * Defines one question: code, text, reference type, answer type, expected answer range, required
 * flag, follow-up question IDs for correct and incorrect answers, a prompt, grading, data link and
 * audit fields, plus its multiple-choice options.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_QA_Question
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";

        public long ReferenceTypeID { get; set; }
        public string Question { get; set; } = "";
        public int AnswerType { get; set; }
        /// <summary>
        /// ExpectedAnswerFrom and ExpectedAnswerTo are doubles, so the range can hold fractional
        /// bounds.
        /// </summary>
        public double ExpectedAnswerFrom { get; set; }
        public double ExpectedAnswerTo { get; set; }
        public YesNoType AnswerRequiredFlag { get; set; }
        /// <summary>
        /// Both follow-up fields hold question IDs as plain longs, with 0 as their unset value.
        /// </summary>
        public long SpawnCorrectQuestionID { get; set; }
        public long SpawnIncorrectQuestionID { get; set; }
        public string IncorrectPrompt { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long DataFieldLinkID { get; set; }
        public long IncorrectAnswerGradeID { get; set; }
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<cls_QA_QuestionMultipleChoice> MultipleChoiceLines { get; set; } = new List<cls_QA_QuestionMultipleChoice>();
    }
}
