/*
 * One process step of a schedule, linked by ScheduleID, TemplateID and ParentProcessID.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_ServiceScheduleProcess
{
    public long ID { get; set; }
    public long ScheduleID { get; set; }
    public long TemplateID { get; set; }
    public long ParentProcessID { get; set; }
    public long StatusID { get; set; }
    public string Description { get; set; } = "";
}
