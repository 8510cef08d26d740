namespace LANTAVIA.Enums
{
    /// <summary>
    /// How a charge type turns weight and cubic into a chargeable weight. Callers use only the
    /// names (cls_TMS_Consignment.GetTotalWeight); the numbers here are this file's own.
    /// </summary>
    public enum eChargeTypePricingMethod
    {
        Undefined = 0,
        PricingPerKgOrCubicMetre = 1,
        PricingPerKgCubicMetreSimple = 2,
        PricingPerKgVehicleOnly = 3,
        PricingPerKgOrCubicMetreAvg = 4
    }
}
