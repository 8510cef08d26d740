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
    Unpriced = Entered, Estimated = Quoted, ReadyForInvoice = Ready, PreForwarded = PreInvoice,
    // Names the callers use for the members above.
    CONSIGN_FIN_STATUS_INVOICED = Invoiced,
    // Members the callers use that the list above did not hold.
    NoChange = 7, None = 8, IN_ACCOUNTS = 9, REPROCESSED = 10, POSTED = 11, NA = 12,
    NotApplicable = 13, NoCharge = 14, Deposited = 15, PendingDeposit = 16, AwaitingDeposit = 17,
    Raised = 18, CONSIGN_FIN_STATUS_PAID = 19, CONSIGN_FIN_STATUS_INVOICED_OFF = 20,
    InProgress = 21, Edited = 22
}
