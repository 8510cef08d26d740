public enum eTransportPackageStatus
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    AtDepot         = 1,
    Manifested      = 2,
    InTransit       = 3,
    Deconstructed   = 4,
    Delivered       = 5,
    // Members the callers use that the list above did not hold.
    OutForDelivery = 6, NotActualDelivered = 7,
    Open = 8, Empty = 9, Closed = 10, Collected = 11, ReadyForCollection = 12, Staged = 13,
    AllocatedtoManifest = 14
}
