/*
 * One question set's answers: an optional signature image plus an initially empty list of lines.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DataEventAnswer
{
    public long QuestionSetID { get; set; }
    public System.Drawing.Image? SignatureImage { get; set; }
    public List<cls_TMS_DataEventAnswerLine> AnswerLines { get; set; } = new();
}
