/*
 * A task under a support note, with its code, progression, status, assignee, dates and reminder
 * count. Properties that start with an underscore hold display text and extra tracking values next
 * to the stored fields.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportTask
    {
        public long ID {  get; set; }
        public long SupportNotesID { get; set; }
        public string Detail { get; set; } = string.Empty;
        public long CodeID { get; set; }
        public long ProgressionID { get; set; }
        public long StatusID { get; set; }
        public long AssignedTo { get; set; }
        public long EnteredBy { get; set; }
        public long UpdatedBy {  get; set; }
        public DateTime FollowUpDate { get; set; }  
        public DateTime CompletionDate { get; set;  }
        public DateTime CompletionDate_Estimation { get; set; }
        public DateTime EnteredDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public long NumRemindersSent { get; set; }
        public DateTime LastReminderSent { get; set; }
        /// <summary>
        /// These underscore strings carry codes, descriptions and usernames beside the matching
        /// IDs; they default to string.Empty, not null.
        /// </summary>
        public string _TaskCode_Code { get; set; } = string.Empty;
        public string _TaskCode_Description { get; set; } = string.Empty;
        public string _ProgressionDescription { get; set; } = string.Empty;
        public string _EnteredByUsername { get; set; } = string.Empty;
        public string _UpdatedByUsername { get; set; } = string.Empty;
        public string _AssignedToUsername { get; set; } = string.Empty;
        public string _StatusCode { get; set; } = string.Empty;
        /// <summary>
        /// This flag and the two _Old dates are never assigned in this class, so they start as
        /// false and DateTime.MinValue until callers set them.
        /// </summary>
        public bool _DetailChanged {  get; set; }
        public DateTime _OldFollowUpDate { get; set; }
        public DateTime _OldCompletionDate_Estimation { get; set; }

    }
}
