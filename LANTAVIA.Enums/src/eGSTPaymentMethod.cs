/// <summary>
/// Cash is 1 and Accrual is 2; the default 0 is neither.
/// </summary>
public enum eGSTPaymentMethod
{
    Cash = 1,
    Accrual = 2,
}
