namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1, so 0 has no name.
    /// </summary>
    public enum e_SystemType
    {
        WMS = 1,
        IMS = 2,
        IMS_RM = 3,
        RMS = 4
    }
}
