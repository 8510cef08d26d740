public enum eTransportPackageStatus
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    AtDepot         = 1,
    Manifested      = 2,
    InTransit       = 3,
    Deconstructed   = 4,
    Delivered       = 5
}
