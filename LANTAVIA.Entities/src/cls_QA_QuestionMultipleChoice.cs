/*
 * Describes one option of a multiple-choice question, with display order, int correct and
 * incorrect flags, a prompt and question IDs for the selected and unselected cases.
 */
namespace LANTAVIA.Entities
{
    public class cls_QA_QuestionMultipleChoice
    {
        public long ID { get; set; }
        public long QuestionID { get; set; }
        public string OptionText { get; set; } = "";
        public int DisplayOrder { get; set; }
        public int CorrectFlag { get; set; }
        public int IncorrectFlag { get; set; }
        public string IncorrectPrompt { get; set; } = "";
        public long SelectedQuestionID { get; set; }
        public long UnSelectedQuestionID { get; set; }
    }
}
