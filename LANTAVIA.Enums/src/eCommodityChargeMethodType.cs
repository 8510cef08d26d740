/// <summary>
/// Starts at 1; 0 is not a charge method.
/// </summary>
public enum eCommodityChargeMethodType
{
    Unit = 1,
    Cubic = 2,
    Weight = 3,
    Length = 4,
    Spaces = 5,
    // Names the callers use for the members above.
    Units = Unit
}
