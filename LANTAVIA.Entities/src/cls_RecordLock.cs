namespace LANTAVIA.Entities
{
    /// <summary>
    /// A record lock held by a user: the same row as cls_RecordLockCopy, whose fields, copy and
    /// comparison it takes.
    /// </summary>
    public class cls_RecordLock : cls_RecordLockCopy
    {
    }
}
