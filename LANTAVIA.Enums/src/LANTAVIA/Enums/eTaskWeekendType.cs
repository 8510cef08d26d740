/*
 * Picks where a scheduled task moves when its date lands on a weekend; RunAsNormal is 0 and so is
 * the default.
 */
namespace LANTAVIA.Enums
{
    public enum eTaskWeekendType
    {
        RunAsNormal = 0,
        RunBefore = 1,
        RunAfter = 2,
        RunOnClosestWeekDay = 3,
        RunOnWeekDayInMonth = 4,
        DoNotRun = 99,
        // Names the callers use for the members above.
        Skip = RunAsNormal, NA = RunAsNormal, None = RunAsNormal, Forward = RunAfter,
        /// <summary>
        /// Each alias shares its target's number, so Comeback and Forward are both 2 and Backward
        /// and Anticipate are both 1; turning such a number back into text may give any of the
        /// names that share it.
        /// </summary>
        Comeback = RunAfter, Backward = RunBefore, Anticipate = RunBefore
    }
}
