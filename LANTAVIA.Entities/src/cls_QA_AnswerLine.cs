/*
 * Holds one numbered answer within an answer set, tied to a question by QuestionID.
 */
namespace LANTAVIA.Entities
{
    public class cls_QA_AnswerLine
    {
        public long ID { get; set; }
        public int LineNo { get; set; }
        public long QuestionID { get; set; }
        public int AnswerValue { get; set; }
        public long PreTripAnswerID { get; set; }
        public int ManualEditFlag { get; set; }
	    /// <summary>
	    /// Defaults to -1, while every other numeric field here defaults to 0.
	    /// </summary>
	    public int GPSAnswerValue { get; set; } = -1;
    }
}
