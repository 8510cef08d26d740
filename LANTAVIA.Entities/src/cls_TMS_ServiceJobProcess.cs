/*
 * One process step of a job, linked by JobID, TemplateID and ParentID, with a status and
 * description.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_ServiceJobProcess
{
    public long ID { get; set; }
    public long JobID { get; set; }
    public long TemplateID { get; set; }
    public long ParentID { get; set; }
    public long StatusID { get; set; }
    public string Description { get; set; } = "";
}
