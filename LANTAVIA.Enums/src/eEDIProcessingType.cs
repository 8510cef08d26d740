/// <summary>
/// Only one processing type; 0 is not a member.
/// </summary>
public enum eEDIProcessingType
{
    StockMovement = 1,
    // Members the callers use that the list above did not hold.
    Empty = 2
}
