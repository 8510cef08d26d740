using System;

namespace LANTAVIA.Enums
{
    /// <summary>
    /// Undefined (0) is what an unset field holds. The values 1 to 7 are interval kinds, 8 to 12
    /// are single-run day rules, and 13 means no automatic schedule.
    /// </summary>
    public enum eTaskScheduleType
    {
        Undefined = 0,
        IntervalSeconds = 1,
        IntervalDailyRange = 2,
        IntervalDOWRange = 3,
        IntervalDOMRange = 4,
        IntervalLastDOMRange = 5,
        IntervalNamedDOMRange = 6,
        IntervalLastNamedDOMRange = 7,
        DayOfWeek = 8,
        DayOfMonth = 9,
        LastDayOfMonth = 10,
        NamedDayOfMonth = 11,
        LastNamedDayOfMonth = 12,
        RunManuallyOnRequest = 13,
        // Names the callers use for the members above.
        Day_Of_Month = DayOfMonth,
        // Names the callers use for the members above.
        SecondsInterval = IntervalSeconds, None = Undefined, Weekly = DayOfWeek,
        DayOfMonthNamed = NamedDayOfMonth,
        // Members the callers use that the list above did not hold.
        Enumerated_Days = 14, Weekly_From_Last_Completion = 15, IntervalTimes = 16,
        MinutesInterval = 17, HoursInterval = 18, Daily = 19, Monthly = 20, Yearly = 21,
        WeekOfMonth = 22, Once = 23
    }
}
