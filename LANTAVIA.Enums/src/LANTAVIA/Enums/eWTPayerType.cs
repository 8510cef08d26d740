namespace LANTAVIA.Enums
{
    /// <summary>
    /// How withholding tax is paid by the payer.
    /// </summary>
    public enum eWTPayerType
    {
        WithheldAtSource = 1,
        PayEveryTime = 2,
        PayOneTime = 3,
        Other = 4,
        // Names the callers use for the members above.
        Pay_Every_Time = PayEveryTime, Pay_One_Time = PayOneTime,
        // Names the callers use for the members above.
        At_Source = WithheldAtSource, Others = Other
    }
}
