/*
 * Chooses how a task runs when its date falls in another month; 0 is the default.
 */
namespace LANTAVIA.Enums
{
    public enum eTaskPrevFollMonth
    {
        RunAsRescheduled = 0,
        RunInCurrentMonth = 1,
        DoNotRun = 2
    }
}
