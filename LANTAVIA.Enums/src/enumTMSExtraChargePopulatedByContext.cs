/// <summary>
/// Source that filled in an extra charge: Unknown at zero, or ChargeType.
/// </summary>
public enum enumTMSExtraChargePopulatedByContext
{
    Unknown     = 0,
    ChargeType  = 1
}
