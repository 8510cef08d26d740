using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.Linq;

namespace LANTAVIA.Entities
{
    #region cls_EmailLogHeader

    /// <summary>
    /// Header for a batch of logged e-mails or exports; the lines point back to it through
    /// HeaderID.
    /// </summary>
    public class cls_EmailLogHeader
    {
        #region DB Fields

        public long ID { get; set; } = 0; // database: ID (bigint)
        public long RunningTypeID { get; set; } = 0; // database: RunningTypeID (bigint)
        public long StatusID { get; set; } = 0; // database: StatusID (bigint)
        public String RunningNo { get; set; } = ""; // database: RunningNo (char)
        public string Note { get; set; } = ""; // database: Note (char)
        public System.DateTime LastUpdated { get; set; } = DateTime.MinValue; // database: LastUpdated (datetime)
        public Int64 LastUserID { get; set; } = 0; // database: LastUserID (bigint)
        public Int64 CreateByID { get; set; } = 0; // database: CreateByID (bigint)
        public System.DateTime CreateDate { get; set; } = DateTime.MinValue; // database: CreateDate (datetime)
        /// <summary>
        /// Stored as a plain int; lines read the same value through the joined field
        /// _HeaderEmailAndExportType.
        /// </summary>
        public Int32 EmailAndExportType { get; set; } //INT EmailAndExportType
        public String EmailMessage { get; set; } = ""; //Char(2000) EmailMessage
        #endregion

        

    }
    #endregion

    #region cls_EmailLogLines

    /// <summary>
    /// One logged message in a batch. Its recipient addresses are kept in the Addresses list, each
    /// with its own status.
    /// </summary>
    public class cls_EmailLogLines
    {
        #region DB Fields

        public long ID { get; set; } = 0; // database: ID (bigint)
        public long HeaderID { get; set; } = 0; // database: HeaderID (bigint)
        public long RefID { get; set; } = 0; // database: RefID (bigint)
        public string Subject { get; set; } = ""; // database: Subject (char)
        public string Sender { get; set; } = ""; // database: Sender (char)
        public string CC { get; set; } = ""; // database: CC (char)
        public string BCC { get; set; } = ""; // database: BCC (char)
        public long TypeID { get; set; } = 0; // database: TypeID (bigint)
        public string ReplyTo { get; set; } = ""; // Char(500) ReplyTo
        public string RefNo { get; set; } = ""; // database: RefNo (char)
        public System.DateTime LastUpdated { get; set; } = DateTime.MinValue; // database: LastUpdated (datetime)
        public Int64 LastUserID { get; set; } = 0; // database: LastUserID (bigint)
        public Int64 StatusID { get; set; } = 0; // database: StatusID (bigint)
        public string Emailbody { get; set; } = ""; // database: Emailbody (char)
        public double NumField1 { get; set; } = 0; // database: NumField1 (float)
        public double NumField2 { get; set; } = 0; // database: NumField2 (float)
        public double NumField3 { get; set; } = 0; // database: NumField3 (float)
        public string TextField1 { get; set; } = ""; // database: TextField1 (char)
        public string TextField2 { get; set; } = ""; // database: TextField2 (char)
        public string TextField3 { get; set; } = ""; // database: TextField3 (char)
        /// <summary>
        /// Starts empty. A line holds any number of addresses, each keyed back to it by
        /// EmailLogLineID.
        /// </summary>
        public System.Collections.Generic.List<cls_EmailLogLineAddress> Addresses { get; set; } = new System.Collections.Generic.List<cls_EmailLogLineAddress>();
        public Int64 GroupID { get; set; } = 0; // database: GroupID (bigint)
        public Int64 GroupStatusID { get; set; } = 0; // database: GroupStatusID (bigint)
        /// <summary>
        /// DateTime.MinValue means no time has been set yet.
        /// </summary>
        public DateTime ScheduleTime { get; set; } = DateTime.MinValue; // database: ScheduleTime (datetime)        
        public YesNoType SendAsOneEmail { get; set; } = YesNoType.No; //0 = No (default), 1 = Yes. Only use when multiple receipients and no master cc's defined (INT SendAsOneEmail)

        //joined fields
        public Int32 _HeaderEmailAndExportType { get; set; } //INT EmailAndExportType, joined column from EmailLogHeader
        #endregion

        /// <summary>
        /// Adds a recipient with the given status. A null, empty or whitespace-only address is
        /// silently ignored, and duplicates are not checked, so the same address can be added
        /// twice.
        /// </summary>
        public void AddNewAddress(string sEmailAddress, Int64 lStatusID)
        {
            if (!String.IsNullOrWhiteSpace(sEmailAddress))
            {
                cls_EmailLogLineAddress clsNewEmailLogLineAddress = new cls_EmailLogLineAddress();
                clsNewEmailLogLineAddress.EmailAddress = sEmailAddress;
                clsNewEmailLogLineAddress.StatusID = lStatusID;                
                Addresses.Add(clsNewEmailLogLineAddress);
            }            
        }

        /// <summary>
        /// Makes a shallow copy: the clone shares the same Addresses list, so adding an address to
        /// one also changes the other. Give the clone a new list before changing its recipients.
        /// </summary>
        public cls_EmailLogLines Clone()
        {
            return (cls_EmailLogLines)this.MemberwiseClone();
        }
    }

    #endregion

    #region cls_EmailLogLineAddress

    /// <summary>
    /// One recipient of a log line, tracked with its own StatusID so each address can succeed or
    /// fail separately.
    /// </summary>
    public class cls_EmailLogLineAddress
    {
        #region DB Fields

        public long ID { get; set; } = 0; // database: ID (bigint)
        public long EmailLogLineID { get; set; } = 0; // database: EmailLogLineID (bigint)
        public string EmailAddress { get; set; } = ""; // database: EmailAddress (char)
        public long StatusID { get; set; } = 0; // database: StatusID (bigint)

        #endregion
    }

    #endregion

    #region cls_EmailLogLinesAttachment

    /// <summary>
    /// Attachment stored against a log line. The spellings EmaiLlogLinesID and FileSzie match the
    /// column names and must stay as they are.
    /// </summary>
    public class cls_EmailLogLinesAttachment
    {
        #region DB Fields

        public long ID { get; set; } = 0; // database: ID (bigint)
        public long EmaiLlogLinesID { get; set; } = 0; // database: EmaiLlogLinesID (bigint)
        public string FileName { get; set; } = ""; // database: FileName (char)
        public double FileSzie { get; set; } = 0; // database: FileSzie (float)
        /// <summary>
        /// No initialiser, so this is null until loaded.
        /// </summary>
        public byte[] Attachment { get; set; } // database: Attachment (image mapped to byte())
        public string _Attachment_VarName { get; set; } // Save attachment with variable name in currency format varname . '_size'

        #endregion

    }

    #endregion
}
