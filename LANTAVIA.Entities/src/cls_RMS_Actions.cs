/*
 * Records one action against a record: scheduled and action dates, acting and authorising users,
 * status and comments.
 */
namespace LANTAVIA.Entities
{
    public class cls_RMS_Actions
    {
        public long ID { get; set; }
        public long RecordID { get; set; }
        public long ActionID { get; set; }
        public DateTime ScheduledDate { get; set; }
        public long ActionUserID { get; set; }
        public DateTime ActionDate { get; set; }
        public long AuthoriseUserID { get; set; }
        public long StatusID { get; set; }
        public string Comments { get; set; } = "";
    }
}
