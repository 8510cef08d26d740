/// <summary>
/// Values 5 and 7 are unused; Purchase = 0 is the default.
/// </summary>
public enum eFleetStatus
{
    Purchase = 0,
    Available = 1,
    Reserved = 2,
    Unavailable = 3,
    Repair = 4,
    Stolen = 6,
    Retired = 8,
    Sold = 9,
    // Members the callers use that the list above did not hold.
    NotAssigned = 10, NoLongerOnManifest = 11,
    OnRoad = 12
}
