/// <summary>
/// Cancelled is -1, Entered 1 and Reconciled 2; the default 0 has no name.
/// </summary>
public enum eFuelTransactionStatus
{
    Cancelled = -1,
    Entered = 1,
    Reconciled = 2,
}
