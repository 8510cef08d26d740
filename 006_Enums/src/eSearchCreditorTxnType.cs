public enum eSearchCreditorTxnType
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Creditor	= 1,
	Payment_Type = 2
}
