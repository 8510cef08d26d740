/*
 * Holds a standard audit message keyed by source and action, both stored as ints, with old and new
 * values and a default and a current description.
 */
namespace LANTAVIA.Entities;

public class cls_AuditLog_StandardMessage
{
    public long ID { get; set; }

    public int SourceEnum { get; set; }

    public int ActionEnum { get; set; }

    public string OldValue { get; set; } = "";

    public string NewValue { get; set; } = "";

    public string DefaultDescription { get; set; } = "";

    public string Description { get; set; } = "";

    public DateTime LastUpdated { get; set; }

    public long LastUpdatedUserID { get; set; }
}
