/*
 * Pairs a line number with an integer answer value.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DataEventAnswerLine
{
    public int LineNo { get; set; }
    public int AnswerValue { get; set; }
}
