/*
 * Records an audit entry tied to a trigger queue ID rather than a reference code. It uses the same
 * source and action enums as cls_AuditLog but has no IP, machine or version fields.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AuditLog_ManifestLine
{
    public long ID { get; set; }

    public long UserID { get; set; }

    public DateTime AuditTime { get; set; }

    public ENumAuditLog_SourceName SourceEnum { get; set; }

    public EnumAuditLog_Action ActionEnum { get; set; }

    public long AuditLogStandardMessageID { get; set; }

    public string Description { get; set; } = "";

    public long TriggerQueueID { get; set; }
}
