/// <summary>
/// Tyre repair kind, one to three: retread, patch or other.
/// </summary>
public enum eTyreRepairType
{
	Retread		= 1,
	Patch		= 2,
	Other		= 3
}
