/// <summary>
/// Tyre movement kind: fitted on, taken off, or inspected.
/// </summary>
public enum eTyreMovementType
{
	TyreOn				= 1,
	TyreOff				= 2,
	TyreInspection		= 3
}
