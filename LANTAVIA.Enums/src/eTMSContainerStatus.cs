public enum eTMSContainerStatus
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Proposed    = 1,
    InTransit   = 2,
    Arrived     = 3,
    Departed    = 4,
    // Members the callers use that the list above did not hold.
    UNKNOWN = 0      
}
