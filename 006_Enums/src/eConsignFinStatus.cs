/// <summary>
/// Cancelled = -1; the values from Entered = 0 to Completed = 6 follow the billing sequence.
/// </summary>
public enum eConsignFinStatus
{
    Cancelled = -1,
    Entered = 0,
    Priced = 1,
    Quoted = 2,
    Ready = 3,
    PreInvoice = 4,
    Invoiced = 5,
    Completed = 6,
    // Names the callers use for the members above.
    Unpriced = Entered, Estimated = Quoted, ReadyForInvoice = Ready, PreForwarded = PreInvoice
}
