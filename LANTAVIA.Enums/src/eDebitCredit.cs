/// <summary>
/// Debit is 1 and Credit is 2; the default 0 is neither.
/// </summary>
public enum eDebitCredit
{
    Debit = 1,
    Credit = 2,
}
