namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1, so 0 has no name.
    /// </summary>
    public enum e_UnavailableDateType
    {
        VALLATRO = 1,
        TMS = 2,
        // Members the callers use that the list above did not hold.
        Delivery = 3, AllDefinedUnavailableDates = 4
    }
}
