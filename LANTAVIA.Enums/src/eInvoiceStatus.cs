/// <summary>
/// Entered = 0 is the default; Reserved = 4 comes after Cancelled.
/// </summary>
public enum eInvoiceStatus
{
    Entered = 0,
    Updated = 1,
    Distributed = 2,
    Cancelled = 3,
    Reserved = 4,
    // Names the callers use for the members above.
    Invoice_Status_Cancel = Cancelled, Invoice_Status_Distributed = Distributed,
    Invoice_Status_Entered = Entered, Invoice_Status_Update = Updated,
    Invoice_Status_Reserved = Reserved, eDeleted = Cancelled, Open = Entered,
    // Members the callers use that the list above did not hold.
    Reversed = 6, PostedInvoice = 7, Working = 8, Unposted = 9, Draft = 10, eDB = 11,
    eProFormaInvoice = 12
}
