/*
 * Describes an email document template: its identifiers, subject, sender, code, name and detail
 * text, plus an HTML body held in a StringBuilder. Active starts as Yes, so a new template is
 * active unless it is changed.
 */
using LANTAVIA.Enums;
using System.Text;

namespace LANTAVIA.Entities
{
    public class cls_DocumentTemplate
    {
        public long ID { get; set; }
        public long GroupID { get; set; }
        public long CRMCategoryID { get; set; }
        public long CRMNoteID { get; set; }
        public long ReceiverEmailTypeID { get; set; }
        public YesNoType SendAsOneEmail { get; set; }
        public string Template_Code { get; set; } = "";
        public string Template_Name { get; set; } = "";
        public string Template_Detail { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public string Subject { get; set; } = "";
        public string Sender { get; set; } = "";
        /// <summary>
        /// Each instance gets its own StringBuilder, so content appended to one template never
        /// shows up in another.
        /// </summary>
        public System.Text.StringBuilder _TemplateContent_HTML { get; set; } = new StringBuilder();

    }
}
