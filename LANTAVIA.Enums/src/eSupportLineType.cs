public enum eSupportLineType
{
	/// <summary>
	/// ESTIMATE is 0, so it is the default.
	/// </summary>
	ESTIMATE	= 0,
	QUOTE		= 1,
	ACTUAL		= 2,
	// Members the callers use that the list above did not hold.
	SlTransactions = 3
}
