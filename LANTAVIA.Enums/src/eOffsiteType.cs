/// <summary>
/// Starts at 1; 0 is not an offsite type.
/// </summary>
public enum eOffsiteType
{
    Depot = 1,
    Yard = 2,
    // Members the callers use that the list above did not hold.
    Offsite = 3
}
