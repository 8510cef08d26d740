/// <summary>
/// Operation Type
/// 1 product
/// 2 STDComment - (STD Comment - was a value in the comment table, now comment + item code to test to make sure line has not been edited)
/// 3 FreeComment
/// </summary>
public enum eRoutingOperationType
{
	Product		    = 1,
	/// <summary>
	/// A standard comment is checked against comment text plus item code, so the line can be tested
	/// for edits.
	/// </summary>
	STDComment	    = 2,
	FreeComment	    = 3,
	// Members the callers use that the list above did not hold.
	eUnknown = 4
}
