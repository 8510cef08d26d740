namespace LANTAVIA.Enums
{
    /// <summary>
    /// FirstDayOfNextMonth is 10, not 4. Undefined (0) is what an unset field holds.
    /// </summary>
    public enum eShortMonthDayAction
    {
        Undefined = 0,
        Skip = 1,
        LastDay = 2,
        SecondLastDay = 3,
        FirstDayOfNextMonth = 10,
        // Names the callers use for the members above.
        Exact_Day = Undefined, NA = Undefined, Last_Days = LastDay, Only_Specified_Day = Skip,
        Last_Days_Exclude_Last_Day = SecondLastDay,
        // Members the callers use that the list above did not hold.
        First_Days = 11
    }
}
