namespace LANTAVIA.Enums
{
    /// <summary>
    /// Undefined is 0. The "Then" members name a first basis and then a second one.
    /// </summary>
    public enum enumConOverallPricingMethod
    {
        Undefined = 0,
        ByConsignmentLine = 1,
        ByConsignmentProduct = 2,
        ByConsignmentWeight = 3,
        ByConsignmentWeightThenProductWeight = 4,
        ByConsignmentProductThenLine = 5,
        ByConsignmentWeightThenLine = 6
    }
}
