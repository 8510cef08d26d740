namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1; 0 (None) is no system type.
    /// </summary>
    public enum e_SystemType
    {
        WMS = 1,
        IMS = 2,
        IMS_RM = 3,
        RMS = 4,
        // Names the callers use for the members above.
        SystemType_WMS = WMS,
        // Members the callers use that the list above did not hold.
        None = 0, Automated = 5, Trader = 6
    }
}
