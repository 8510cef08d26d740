/*
 * Lists trigger actions; AuditLog_ManifestLine, at 1, is the only one.
 */
namespace LANTAVIA.Enums
{
    public enum e_TriggerAction
    {
        AuditLog_ManifestLine = 1,
    }
}
