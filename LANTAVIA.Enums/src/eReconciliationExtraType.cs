/// <summary>
/// Whether a reconciliation extra is income, one, or expense, two.
/// </summary>
public enum eReconciliationExtraType
{
    Income  = 1,
    Expense = 2
}
