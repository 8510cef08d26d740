namespace LANTAVIA.Enums
{
    /// <summary>
    /// How an extra charge's pricing code finds its quantity (the feedback value of its
    /// ExtraChargesCalcMethod table): by item count, cubic metres, kilograms or tonnes.
    /// </summary>
    public enum enumExtraPricingCalculationMethod
    {
        PerItemSearchByQty = 1,
        PerCubicMetreSearchByLinearQty = 2,
        PerKilogramSearchByWeight = 3,
        PerTonneSearchByWeight = 4
    }
}
