/// <summary>
/// Units rise from Second at 0 to Year at 6 in increasing length; Second is the default.
/// </summary>
public enum eFrequencyType
{
    Second = 0,
    Minute = 1,
    Hour = 2,
    Day = 3,
    Week = 4,
    Month = 5,
    Year = 6,
}
