public enum eThaiTaxStatus
{
	/// <summary>
	/// Negative values are reversal and cancel states; Normal is 0, so it is the default.
	/// </summary>
	Reversed	= -2,
	Cancelled	= -1,
	Normal		= 0,
	Exempt		= 1,
	Replaced	= 2,
	Replacement = 3,
	// Members the callers use that the list above did not hold.
	OK = 4, ReversedInvalid = 5, ReplacedPosted = 6
}
