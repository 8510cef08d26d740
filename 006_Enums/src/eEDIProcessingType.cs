/// <summary>
/// Only one processing type; 0 is not a member.
/// </summary>
public enum eEDIProcessingType
{
    StockMovement = 1,
}
