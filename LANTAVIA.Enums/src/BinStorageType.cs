/// <summary>
/// Undefined = 0 is what default(BinStorageType) and uninitialised fields give.
/// </summary>
public enum BinStorageType
{
    Undefined = 0,
    Racking = 1,
    BlockStacked = 2,
    // Members the callers use that the list above did not hold.
    Pallet = 3,
}
