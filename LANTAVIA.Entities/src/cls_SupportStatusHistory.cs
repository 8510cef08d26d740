/*
 * Records one status change on a support note: the new status ID, when it changed and who changed
 * it.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportStatusHistory
    {
        public long ID { get; set; }
        public long SupportNoteID { get; set; }
        public long StatusID { get; set; }
        public System.DateTime StatusChangedDate { get; set; }
        public long StatusChangedByID { get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
