/*
 * Holds a question set and its ordered lines. Each cls_TMS_QuestionSetLine links a set
 * (QuestionSetID) to a question (QuestionID) at a LineNo. Lines starts as an empty list, and the
 * set carries its own QuestionSetID in addition to ID.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_QuestionSet
{
    public long ID { get; set; }
        
    public string Code { get; set; } = "";
        
    public string Description { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;

    public List<cls_TMS_QuestionSetLine> Lines { get; set; } = new();
        
    public long EnteredByID { get; set; }
        
    public DateTime EnteredDate { get; set; }
        
    public long LastUpdatedByID { get; set; }
        
    public DateTime LastUpdated { get; set; }

    public long QuestionSetID { get; set; }
}

public class cls_TMS_QuestionSetLine
{
    public long ID { get; set; }
        
    public long QuestionSetID { get; set; }
        
    public int LineNo { get; set; }
        
    public long QuestionID { get; set; }
}
