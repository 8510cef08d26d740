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
    // A manifest in transit (Unclosed) is loaded off when it arrives (Loaded), as the queue's
    // arrive request sets it.
    Unclosed = InTransit, Loaded = Arrived,
    // Members the callers use that the list above did not hold.
    Open = 6, LoadPlan = 8, LIVE = 9, Outbound = 10,
    Active = 11, Removed = 12
}
