/// <summary>
/// Reconciles against a bank account, one, or a GL account, two.
/// </summary>
public enum eReconciliationMode
{
	BankAccount	= 1,
	GLAccount   = 2
}
