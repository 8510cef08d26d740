/// <summary>
/// Till transaction kinds, one to nine, from Register and Balance through sales documents to
/// BankCash.
/// </summary>
public enum eTillTransactionType
{
    Register        = 1,
    Adjustment      = 2,
    Balance         = 3,
    Invoice         = 4,
    CreditNote      = 5,
    CashReceipt     = 6,
    PettyCash       = 7,
    Unregister      = 8,
    BankCash        = 9
}
