public enum eTMSContainerStatus
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Proposed    = 1,
    InTransit   = 2,
    Arrived     = 3,
    Departed    = 4      
}
