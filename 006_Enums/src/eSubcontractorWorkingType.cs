public enum eSubcontractorWorkingType
{
	/// <summary>
	/// Pickup is 0, so it is the default.
	/// </summary>
	Pickup		= 0,
	Delivery	= 1
}
