/// <summary>
/// States of a reconciliation extra, one to three: Entered, Distributed or Cancelled.
/// </summary>
public enum eReconciliationExtraStatus
{
    Entered         = 1,
    Distributed     = 2,
    Cancelled       = 3
}
