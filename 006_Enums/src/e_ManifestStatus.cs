public enum e_ManifestStatus
{
    /// <summary>
    /// Cancelled is -1 and Proposed is 0, so the default is Proposed.
    /// </summary>
    Cancelled       = -1,
    Proposed        = 0,
    InTransit       = 1,
    Arrived         = 2,
    Completed       = 3,
    Runsheet        = 4,
    // Names the callers use for the members above.
    ManifestInTransit = InTransit, ManifestCompleted = Completed, ManifestCancelled = Cancelled,
    ManifestPlanned = Proposed, AtDestination = Arrived, NEW_MANIFEST = Proposed,
    Created = Proposed, Closed = Completed,
    // Members the callers use that the list above did not hold.
    Loaded = 5, Open = 6, Unclosed = 7, LoadPlan = 8, LIVE = 9, Outbound = 10,
    Active = 11, Removed = 12
}
