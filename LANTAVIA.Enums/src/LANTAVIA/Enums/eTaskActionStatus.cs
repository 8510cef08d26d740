/*
 * Records the outcome of a task action; the values 3 to 6 have no name.
 */
namespace LANTAVIA.Enums
{
    public enum eTaskActionStatus
    {
        Entered = 1,
        Skipped = 2,
        Failed = 7,
        Processed = 8,
        Cancelled = 9
    }
}
