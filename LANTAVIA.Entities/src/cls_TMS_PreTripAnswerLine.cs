/*
 * One numbered answer to a question, tied to its parent by PreTripAnswerID; AnswerValue starts at
 * 0 while GPSAnswerValue starts at -1.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_PreTripAnswerLine
{
    public long ID { get; set; }
    public int LineNo { get; set; }
    public long QuestionID { get; set; }
    public int AnswerValue { get; set; }
    public int GPSAnswerValue { get; set; } = -1;   // 0=NoIssue, 1=Issue, -1=Not Entered 
    public long PreTripAnswerID { get; set; }
    public int ManualEditFlag { get; set; }         // 1=Manually Edited 
}
