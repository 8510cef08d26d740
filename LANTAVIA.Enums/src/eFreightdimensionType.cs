/// <summary>
/// Starts at 1; 0 is not a dimension type.
/// </summary>
public enum eFreightdimensionType
{
    Items = 1,
    Pallets = 2,
    Cubic = 3,
    Weight = 4,
    Height = 5,
    Length = 6,
    Width = 7,
    // Names the callers use for the members above.
    item = Items
}
