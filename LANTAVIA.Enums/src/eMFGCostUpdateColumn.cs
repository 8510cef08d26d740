/// <summary>
/// Total is 5, yet Packaging, listed before it, is 6, so the order of values differs from the order
/// in the list.
/// </summary>
public enum eMFGCostUpdateColumn
{
    Materials = 1,
    Labour = 2,
    Overhead = 3,
    External = 4,
    Packaging = 6,
    Total = 5,
}
