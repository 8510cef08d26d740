public enum eStockOrderStatus
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Entered		    = 1,
	Receipted		= 2,
	Cancelled		= 3,
	Transferred		= 4,
	// Members the callers use that the list above did not hold.
	AUTO_CREATED = 5, PENDING = 6
}
