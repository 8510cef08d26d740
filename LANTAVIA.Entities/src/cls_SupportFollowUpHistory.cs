/*
 * Holds one follow-up entry for a support note: its date, the allocated user, the priority and
 * status IDs, who entered it, a description and the last update time.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportFollowUpHistory
    {
        public long ID { get; set; }
        public long SupportNoteID { get; set; }
        public DateTime FollowUpDate { get; set; }
        public long FollowUpAllocateToID { get; set; }
        public long FollowUpPriorityID { get; set; }
        public long FollowUpStatusID { get; set; }  
        public long FollowUpEnteredByID { get; set; }
        public string FollowUpDescription { get; set; } = "";
        public DateTime LastUpdated { get; set; }
    }
}
