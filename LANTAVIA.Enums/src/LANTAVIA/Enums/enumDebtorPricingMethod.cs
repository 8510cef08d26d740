namespace LANTAVIA.Enums
{
    /// <summary>
    /// Example: if the price levels go 5, 6, 7, 8, 9, 10, six cars cost 45 with Cumulative, but 30
    /// with FlatNormal at 5 each.
    /// </summary>
    public enum enumDebtorPricingMethod
    {
        Unknown = 0,
        FlatNormal = 1,         // cars each pricelevel $5, 6 cars will be $30
        Cumulative = 2          // cars: pricelevel 1 = $5, pricelevel 2 = $6, etc .. 6 cars wil be the sum of $5, $6, $7 (pricelevel up to the 6th car)
    }
}
