/*
 * Places one question, by QuestionID, at a numbered line of a question set.
 */
namespace LANTAVIA.Entities
{
    public class cls_QA_QuestionSetLine
    {
        public long ID { get; set; }
        public long QuestionSetID { get; set; }
        public int LineNo { get; set; }
        public long QuestionID { get; set; }
    }
}
