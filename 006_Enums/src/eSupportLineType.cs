public enum eSupportLineType
{
	/// <summary>
	/// ESTIMATE is 0, so it is the default.
	/// </summary>
	ESTIMATE	= 0,
	QUOTE		= 1,
	ACTUAL		= 2
}
