/// <summary>
/// Starts at 1; 0 is not a cost update method.
/// </summary>
public enum eCostUpdateMethod
{
    Average = 1,
    Standard = 2,
    LastCost = 3,
    // Names the callers use for the members above.
    Weighted_Average = Average, eAverageCost = Average, eLastCostHistoric = LastCost,
    // Members the callers use that the list above did not hold.
    FIFO = 4, Using_Receipt_Only = 5
}
