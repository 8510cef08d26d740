namespace LANTAVIA.Enums
{
    /// <summary>
    /// Number of decimals a value is rounded to when read (CommonFunctions.GetValue).
    /// </summary>
    public enum enumRoundOff
    {
        QuantityField = 4
    }
}
