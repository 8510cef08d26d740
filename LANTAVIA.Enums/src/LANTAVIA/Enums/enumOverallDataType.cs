namespace LANTAVIA.Enums;

public enum enumOverallDataType
{
    /// <summary>
    /// Zero is the default for an unset field.
    /// </summary>
    Unknown = 0,
    Text    = 1,
    Number  = 2,
    Date    = 3,
    Binary  = 4,
    // Names the callers use for the members above.
    Numberate = Number, Stringate = Text, Datetime = Date, CURRENCY = Number, Blob = Binary
}
