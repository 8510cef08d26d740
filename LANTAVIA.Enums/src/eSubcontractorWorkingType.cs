namespace LANTAVIA.Enums;

public enum eSubcontractorWorkingType
{
	/// <summary>
	/// Pickup is 0, so it is the default.
	/// </summary>
	Pickup		= 0,
	Delivery	= 1,
	// Names the callers use for the members above.
	Pickups = Pickup
}
