public enum enumDataType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    String      = 1,
    Date        = 2,
    Number      = 3,
    // Names the callers use for the members above.
    eDate = Date,
    // Names the callers use for the members above.
    Numeric = Number, eNumeric = Number, Currency = Number, StringEn = String, Text = String,
    eText = String, DateEn = Date, MultiRowDateField = Date,
    // Members the callers use that the list above did not hold.
    Undefined = 0, UnSet = 4
}
