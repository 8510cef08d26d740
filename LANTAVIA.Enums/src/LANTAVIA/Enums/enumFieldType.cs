namespace LANTAVIA.Enums
{
    /// <summary>
    /// The leading underscores are part of the names. Values run from 1 to 3.
    /// </summary>
    public enum enumFieldType
    {
        _String = 1,
        _Numeric = 2,
        _Date = 3,
        // Names the grid column callers pass; each stands for one of the three values above.
        sqlString = _String,
        StringField = _String,
        _SearchCode = _String,
        LongField = _Numeric,
        DecimalField = _Numeric,
        DateField = _Date
    }
}
