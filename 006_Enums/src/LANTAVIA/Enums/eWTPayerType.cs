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
        Other = 4
    }
}
