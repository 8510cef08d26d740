/*
 * Holds the stages of a service job; Created is 0, so an unset status reads as Created.
 */
namespace LANTAVIA.Enums
{
    public enum eServiceJobStatus
    {
        Created = 0,
        Quoted = 1,
        InProgress = 2,
        Complete = 3,
        Invoiced = 4,
        Closed = 5,
        OnHold = 6,
        Cancelled = 7
    }
}
