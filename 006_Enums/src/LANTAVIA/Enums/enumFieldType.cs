namespace LANTAVIA.Enums
{
    /// <summary>
    /// The leading underscores are part of the names. Values run from 1 to 3.
    /// </summary>
    public enum enumFieldType
    {
        _String = 1,
        _Numeric = 2,
        _Date = 3
    }
}
