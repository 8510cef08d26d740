public enum eSearchCreditorTxnType
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Creditor	= 1,
	Payment_Type = 2,
	// Members the callers use that the list above did not hold.
	Normal = 3, Refresh = 4
}
