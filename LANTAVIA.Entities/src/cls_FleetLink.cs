/*
 * Groups fleet items under a code and description; Active starts at Yes and FleetLinkLines stays
 * null until assigned.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_FleetLink
{
    public long ID { get; set; }
    public string Code { get; set; } = "";
    public string Description { get; set; } = "";
    public YesNoType Active { get; set; } = YesNoType.Yes;
    public cls_FleetLinkLine[] FleetLinkLines { get; set; }
}
