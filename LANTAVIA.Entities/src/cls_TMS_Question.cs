/*
 * Holds one question with its code, text and expected answer, the prompt shown for a wrong answer,
 * and a flag for whether an answer is required. Active defaults to Yes.
 */
namespace LANTAVIA.Entities;
    
public class cls_TMS_Question
{
    public long ID { get; set; }
        
    public string Code { get; set; } = "";
        
    public string Question { get; set; } = "";
        
    public string ExpectedAnswer { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        
    public string IncorrectPrompt { get; set; } = "";
        
    public long EnteredByID { get; set; }
        
    public DateTime EnteredDate { get; set; }
        
    public long LastUpdatedByID { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public LANTAVIA.Enums.YesNoType AnswerRequiredFlag { get; set; }
}
