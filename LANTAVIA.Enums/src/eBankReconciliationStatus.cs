/// <summary>
/// Cancelled sits at -1, below Entered at 0, so a default value reads Entered.
/// </summary>
public enum eBankReconciliationStatus
{
    Cancelled = -1,
    Entered = 0,
    Closed = 1,
    Balanced = 2,
    Unbalanced = 3,
}
