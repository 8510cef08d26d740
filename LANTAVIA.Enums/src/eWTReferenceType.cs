public enum eWTReferenceType
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Debtor_CashReceipt	= 1,
	Creditor_Payment	= 2,
	Prompt_Payment		= 3,
	// Names the callers use for the members above.
	CashReceipts = Debtor_CashReceipt
}
