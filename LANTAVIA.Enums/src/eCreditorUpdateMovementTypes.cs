/// <summary>
/// Starts at 1; 0 is not a movement type.
/// </summary>
public enum eCreditorUpdateMovementTypes
{
    Invoices = 1,
    Credits = 2,
    Payments = 3,
    Journals = 4,
    WithholdingTax = 5,
    Adjustments = 6,
    // Names the callers use for the members above.
    ucmtWithholdingTax = WithholdingTax,
    // Names the callers use for the members above.
    ucmtCredit = Credits, ucmtInvoice = Invoices, ucmtJournal = Journals, ucmtReceipt = Payments,
    ucmtAdjustment = Adjustments, CreditMemo = Credits, Invoice = Invoices, Journal = Journals,
    Payment = Payments
}
