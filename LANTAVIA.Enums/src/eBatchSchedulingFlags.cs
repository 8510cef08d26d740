using System;

/// <summary>
/// Members are combined bitwise and each takes one bit; value 2 is free. Backed by long.
/// </summary>
[Flags]
public enum eBatchSchedulingFlags : long
{
    ConsecutiveSchedules = 1,
    MoveSourceBack = 4,
    HonourPreferredShifts = 8,
    // Names the callers use for the members above.
    ScheduleConsecutively = ConsecutiveSchedules,
    // Members the callers use that the list above did not hold.
    OverDueAllowed = 2
}
