/*
 * Reports how a task run ended; the values 6 and 7 have no name, so Paused is 8.
 */
namespace LANTAVIA.Enums
{
    public enum eTaskStatus
    {
        Successful = 1,
        InvalidData = 2,
        InvalidFile = 3,
        ErrorOccurred = 4,
        Warning = 5,
        Paused = 8,
        SuccessfulRequiresReview = 9
    }
}
