/*
 * Joins one FleetID to one cls_FleetLink through FleetLinkID.
 */
namespace LANTAVIA.Entities;

public class cls_FleetLinkLine
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public long FleetLinkID { get; set; }
}
