/// <summary>
/// Stock movement states; Entered is zero and PartPicked comes last at three.
/// </summary>
public enum eStockMovementStatus
{
	Entered		        = 0,
	PickGenerated       = 1,
	Despatched          = 2,
	PartPicked	        = 3
}
