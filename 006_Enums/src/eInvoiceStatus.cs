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
}
