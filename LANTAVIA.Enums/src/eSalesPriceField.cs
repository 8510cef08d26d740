public enum eSalesPriceField
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	OrderDate	    = 1,
	DateWanted	    = 2,
	// Names the callers use for the members above.
	Delivery_Date = DateWanted,
	// Members the callers use that the list above did not hold.
	e_Empty = 3
}
