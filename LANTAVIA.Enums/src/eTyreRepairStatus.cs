/// <summary>
/// Tyre repair states; Cancelled sits apart at nine.
/// </summary>
public enum eTyreRepairStatus
{
	Entered		= 1,
	Repaired	= 2,
	Completed	= 3,
	Cancelled	= 9
}
