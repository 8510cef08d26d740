/// <summary>
/// Note3 bit Y   1=PickSlip Printed, 2 = Issued, 3 = Cancelled...4=InProgress
/// </summary>
public enum ePutawayStatus
{
	/// <summary>
	/// These are stored as numbers, so keep the existing values.
	/// </summary>
	PickSlipPrinted	    = 1,
	Issued			    = 2,
	Cancelled		    = 3,
    InProgress          = 4,
	// Members the callers use that the list above did not hold.
	Complete = 5, NotStarted = 6
}
