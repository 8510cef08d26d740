public enum eTripPlanBreakType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    JourneyStart        = 1,
    Rest                = 2,
    NightRest           = 3,
    Destination         = 4,
    StationaryRest      = 5,
    RestDay             = 6,
    // Members the callers use that the list above did not hold.
    Authorized_Break = 7
}
