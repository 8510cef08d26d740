/// <summary>
/// Cancelled = 6 falls between active statuses, so ordering by value does not separate it out.
/// </summary>
public enum eCustOrdFinancialStatus
{
    Entered = 1,
    Priced = 2,
    ReadyToInvoice = 3,
    PreInvoice = 4,
    Invoiced = 5,
    Cancelled = 6,
    Processed = 7,
    NonInvoiceable = 8,
    // Names the callers use for the members above.
    eSelected_For_Invoicing = ReadyToInvoice,
    // Members the callers use that the list above did not hold.
    In_Accounts = 9, Posted = 10
}
