public enum enumWMSExtraChargePopulatedByContext
{
    /// <summary>
    /// Unknown 0 covers unset values.
    /// </summary>
    Unknown     = 0,
    ChargeType  = 1,
    // Names the callers use for the members above.
    eChargeType = ChargeType
}
