using LANTAVIA.Enums;
using System;
using System.Text;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// E-mail document template. The int and YesNoType fields act as flags; Active defaults to 0
    /// here.
    /// </summary>
    public class cls_EmailDocumentTemplate
    {
               
        #region DB Fields

        //Db Fields
        public long ID { get; set; } = 0; //Int64 ID
        public long TemplateForID { get; set; } = 0; // Int64 TemplateForID
        public String TemplateName { get; set; } = "";  // Char(50) TemplateName
        public long ReceiverEmailTypeID { get; set; } = 0; //Int64 ReceiverEmailTypeID
        public System.DateTime LastUpdated { get; set; } = DateTime.MinValue; // DateTime LastUpdated
        public Int64 LastUserID { get; set; } = 0; // Int64 LastUserID 
        public Int64 CreateByID { get; set; } = 0;//Int64 CreateByID 
        public DateTime CreateDate { get; set; } = DateTime.MinValue; // DateTime CreateDate 
        public String Sender { get; set; } = "";    // Char(500) Sender
        public String CCEmail { get; set; } = "";     // Char(500) CC        
        public String BCCEmail { get; set; } = "";     // Char(500) BCC       
        public String ReplyTo { get; set; } = ""; // Char(500) ReplyTo        
        public String Subject { get; set; } = "";     // Char(500) Subject
        public string Note { get; set; } = "";    // Char(1000) Note
        /// <summary>
        /// A public field, not a property, so reflection or binding code that reads only properties
        /// will skip it.
        /// </summary>
        public string ReceiverAddress = "";
        public Int32 Active { get; set; } = 0; // Int Active        
        /// <summary>
        /// Filename and DefaultPath have no initialiser and may be null, unlike the other strings.
        /// </summary>
        public String Filename { get; set; }  // Char(500) Filename
        public long SenderEmailTypeID { get; set; } = 0; // Int64 SenderEmailTypeID
        public String DefaultPath { get; set; } // Char(300) DefaultPath
        /// <summary>
        /// This and the UseSender flags have no initialiser, so they start at 0.
        /// </summary>
        public Int32 ShowSaveAsDialog { get; set; } // Int ShowSaveAsDialog
        public Int64 TemplateUserID { get; set; } = 0; // Int64 TemplateUserID
        public Int32 UseSender { get; set; } // Int UseSender
        public Int32 UseSenderCC { get; set; } // int UseSenderCC
        public Int32 UseSenderBCC { get; set; } // int UseSenderBCC
        public YesNoType SendAsOneEmail { get; set; } // INT SendAsOneEmail
        /// <summary>
        /// The template bodies are kept in StringBuilders in memory but stored as binary columns,
        /// so they are converted when loaded and saved.
        /// </summary>
        public System.Text.StringBuilder _TemplateContent_RTF { get; set; } = new System.Text.StringBuilder(); // database: TemplateContent_RTF (varbinary(2147483647) mapped to byte()) 
        public System.Text.StringBuilder _TemplateContent_HTML { get; set; } = new System.Text.StringBuilder(); // database : TemplateContent_HTML (varbinary(2147483647) mapped to byte()) 
        public System.Text.StringBuilder _TemplateContent_TXT { get; set; } = new System.Text.StringBuilder(); // database : TemplateContent_TXT (varbinary(2147483647) mapped to byte()) 
        /// <summary>
        /// Underscored members are either joined or derived values; the Code and Description fields
        /// are filled from the Type table.
        /// </summary>
        public long _SenderReferenceTypeID { get; set; } = 0; // database: SenderReferenceTypeID (int)
        public Int32 _SenderReferenceTypeeNum { get; set; } = 0; // database: SenderReferenceTypeNum (int)
        public String _SenderReferenceTypeCode { get; set; } = ""; // joined column database: SenderReferenceTypeCode, table: Type, column: Code, method based
        public String _SenderReferenceTypeDescription { get; set; } = ""; // joined column database: SenderReferenceTypeDescription, table: Type, column: Description, method based
        public long _ReceiverReferenceTypeID { get; set; } = 0; // database: ReceiverReferenceTypeID (int)
        public Int32 _ReceiverReferenceTypeeNum { get; set; } = 0; // database: ReceiverReferenceTypeNum (int)
        public String _ReceiverReferenceTypeCode { get; set; } = ""; // joined column database: ReceiverReferenceTypeCode, table: Type, column: Code, method based
        public String _ReceiverReferenceTypeDescription { get; set; } = ""; // joined column database: ReceiverReferenceTypeDescription, table: Type, column: Description, method based
        /// <summary>
        /// Neither of these carries a column comment, so treat them as runtime values rather than
        /// stored fields.
        /// </summary>
        public String _SQLGetDocumentSenderID { get; set; } = "";
        public String _DocumentSenderEmailAddress { get; set; } = "";

        #endregion
    }
}
