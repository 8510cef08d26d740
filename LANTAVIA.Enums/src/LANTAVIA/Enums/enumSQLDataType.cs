namespace LANTAVIA.Enums;

public enum enumSQLDataType
{
    /// <summary>
    /// Zero means the SQL type is unknown.
    /// </summary>
    Unknown     = 0,
    nVarChar    = 1,
    nText       = 2,
    bigInt      = 3,
    decimalNumber = 4,
    Int         = 5,
    dateTime    = 6,
    bit         = 7,
    smallInt    = 8,
    Binary      = 9,
    // Names the callers use for the members above.
    DATE_TIME = dateTime,
    // Names the callers use for the members above.
    VarChar = nVarChar, Text = nText, Decimal = decimalNumber, DECIMAL_ = decimalNumber,
    Image = Binary, BinaryBlob = Binary, TextVariable = nVarChar, IntegerNumber = Int,
    YesNoBit = bit, ObjectID = bigInt, ObjectString = nVarChar, Text255 = nVarChar,
    // Members the callers use that the list above did not hold.
    AutoLookupField = 10
}
