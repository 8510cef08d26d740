namespace LANTAVIA.Enums
{
    /// <summary>
    /// UNKNOWN is 6, not 0. An unset field reads as 0, which has no name.
    /// </summary>
    public enum enumFormOpeningMode 
    {
        ADD = 1,
        UPDATE = 2,
        VIEW = 3,
        LISTING = 4,
        LISTBOX = 5,
        UNKNOWN = 6
    }

}
