public enum eStockOrderStatus
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Entered		    = 1,
	Receipted		= 2,
	Cancelled		= 3,
	Transferred		= 4
}
