/// <summary>
/// All = 0 is the default and doubles as "every type" for filtering.
/// </summary>
public enum eInvoiceRecordType
{
    All = 0,
    Invoice = 1,
    CreditNotes = 2,
    Quote = 3,
    ServiceInvoice = 4,
    ServiceCreditNote = 5,
    InvoiceTemplate = 6,
    // Names the callers use for the members above.
    CreditNote = CreditNotes, DebtorInvoice = Invoice, LANTAVIA_Invoice = Invoice,
    DebtorServiceInvoice = ServiceInvoice, DebtorCreditNote = CreditNotes,
    DebtorServiceCreditNote = ServiceCreditNote
}
