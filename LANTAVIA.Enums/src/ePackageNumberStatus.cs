/// <summary>
/// Starts at 1; 0 is not a status.
/// </summary>
public enum ePackageNumberStatus
{
    Available = 1,
    Used = 2,
    Void = 3,
    Reserved = 4,
    Deconstructed = 5,
    Cancelled = 6,
    // Names the callers use for the members above.
    FREE = Available, Open = Available,
    // Members the callers use that the list above did not hold.
    Tracked = 7
}
