/// <summary>
/// Record kinds run 1–12 without gaps; reversals 9, 10 and 12 each have a value of their own, apart
/// from the kinds they reverse.
/// </summary>
public enum eDebtorTransactionRecordType
{
    Invoice = 1,
    Journal = 2,
    Receipt = 3,
    Credit = 4,
    Settlement_Discount = 5,
    DebtorJournal = 6,
    InitialLoading = 7,
    WithholdingTax = 8,
    ReverseInvoiceUpdate = 9,
    ReverseCreditUpdate = 10,
    Adjustment = 11,
    ReverseDebtorJournal = 12,
}
