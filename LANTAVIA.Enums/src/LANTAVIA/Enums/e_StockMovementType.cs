namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1, so 0 has no name.
    /// </summary>
    public enum e_StockMovementType
    {
        MOVEMENT = 1,
        TRANSFER = 2,
        KIT_ASSEMBLY = 3,
        // Members the callers use that the list above did not hold.
        Replenishment = 4
    }
}
