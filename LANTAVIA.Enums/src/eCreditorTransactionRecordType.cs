/// <summary>
/// Record kinds run 1–13 without gaps; each reversal (9, 10 and 13) has a value of its own, apart
/// from the kind it reverses.
/// </summary>
public enum eCreditorTransactionRecordType
{
    Invoice = 1,
    Journal = 2,
    Payment = 3,
    Credit = 4,
    CreditorJournal = 5,
    InitialLoading = 6,
    ServiceInvoice = 7,
    WithholdingTax = 8,
    ReverseInvoice = 9,
    ReverseCredit = 10,
    Adjustments = 11,
    ServiceAdjustment = 12,
    ReverseCreditorJournal = 13,
}
