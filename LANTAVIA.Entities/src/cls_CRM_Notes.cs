/*
 * Plain data holder for one CRM note or task, with a copy method. Strings start empty, IDs start
 * at zero and DateTime members start at DateTime.MinValue until they are set.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// CRM note or task (CRM_Notes table), for a debtor, creditor or prospect; recurring tasks use RecurrenceFlag and the interval fields.
    /// </summary>
    public class cls_CRM_Notes
    {
        public long ID { get; set; }
        public long AssignedToUserID { get; set; }
        public long CategoryID { get; set; }
        public long CodeID { get; set; }
        public DateTime CompletionDate { get; set; }
        public string Contact { get; set; } = "";
        public long CreatedByUserID { get; set; }
        public DateTime CreatedDateTime { get; set; }
        public long CreditorID { get; set; }
        public long DebtorID { get; set; }
        public string Detail { get; set; } = "";
        public long DocReferenceID { get; set; }
        public int DocReferenceType { get; set; }
        public DateTime FollowupDate { get; set; }
        /// <summary>
        /// IsProspect is an int, unlike RecurrenceFlag, which is a YesNoType, so it is compared as
        /// a number.
        /// </summary>
        public int IsProspect { get; set; }
        public DateTime LastReminder { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByUserID { get; set; }
        public long ManagerID { get; set; }
        public DateTime NextDueDate { get; set; }
        public long NotesTypeID { get; set; }
        public long PreviousTaskID { get; set; }
        public long ProgressionStatusID { get; set; }
        public long ProspectID { get; set; }
        public YesNoType RecurrenceFlag { get; set; }
        public int RecurrenceInterval { get; set; }
        public long RecurrenceIntervalID { get; set; }
        public string Reference { get; set; } = "";
        public long StatusID { get; set; }
        public DateTime TxnDate { get; set; }
        public string TxnNo { get; set; } = "";

        /// <summary>
        /// MemberwiseClone copies every field shallowly, but each member here is a value type, an
        /// enum or an immutable string. The copy therefore shares no mutable state, and editing it
        /// leaves the source unchanged.
        /// </summary>
        public cls_CRM_Notes Clone()
        {
            return (cls_CRM_Notes)this.MemberwiseClone();
        }
    }
}
