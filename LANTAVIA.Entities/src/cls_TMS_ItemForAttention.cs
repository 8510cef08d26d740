/*
 * A noted item for a fleet item with entered, required and completed dates and with priority, job,
 * user and status IDs; unset dates stay at DateTime.MinValue.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_ItemForAttention
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public DateTime EnteredDate { get; set; }
    public DateTime RequiredDate { get; set; }
    public DateTime CompletedDate { get; set; }
    public long PriorityID { get; set; }
    public long JobID { get; set; }
    public long UserID { get; set; }
    public long StatusID { get; set; }
    public string ItemDesc { get; set; } = "";
    public string ItemDetail { get; set; } = "";
    public DateTime LastUpdated { get; set; }
}
