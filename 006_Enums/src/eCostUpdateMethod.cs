/// <summary>
/// Starts at 1; 0 is not a cost update method.
/// </summary>
public enum eCostUpdateMethod
{
    Average = 1,
    Standard = 2,
    LastCost = 3,
}
