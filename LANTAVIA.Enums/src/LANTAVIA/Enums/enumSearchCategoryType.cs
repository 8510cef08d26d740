namespace LANTAVIA.Enums;

public enum enumSearchCategoryType
{
    /// <summary>
    /// ALL and NONE are values of their own, not bit combinations.
    /// </summary>
    QuickSearch = 1,
    AdvanceSearch = 2,
    ALL = 3,
    NONE = 4,
    // Names the callers use for the members above.
    NA = NONE
}
