public enum e_ManifestJobType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Line_Haul       = 1,
    Local           = 2
}
