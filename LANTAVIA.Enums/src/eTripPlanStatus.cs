public enum eTripPlanStatus
{
    /// <summary>
    /// Cancelled is -1, below every live state.
    /// </summary>
    Cancelled       = -1,
    Proposed        = 1,
    InTransit       = 2,
    Completed       = 3,
    Finalised       = 4,
    OutOfBalance    = 5,
    // Names the callers use for the members above.
    New = Proposed,
    // Members the callers use that the list above did not hold.
    Approved = 6
}
