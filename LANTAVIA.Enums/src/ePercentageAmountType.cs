/// <summary>
/// Percentage is 1 and Amount is 2; the default 0 is neither.
/// </summary>
public enum ePercentageAmountType
{
    Percentage = 1,
    Amount = 2,
}
