namespace LANTAVIA.Enums;

public enum enumOverallWeightCalulationType
{
    /// <summary>
    /// Zero is the default; neither weight basis is chosen.
    /// </summary>
    Undefined       = 0,
    ByDeadWeight    = 1,
    ByCubicWeight   = 2,
    // Names the callers use for the members above.
    Cubic_calculation = ByCubicWeight
}
