namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1, so 0 has no name.
    /// </summary>
    public enum eValStdText
    {
        EMPTY = 1,
        NOTEMPTY = 2,
        // Names the callers use for the members above.
        strTextNotEmpty = NOTEMPTY, MustEmpty = EMPTY,
        // Members the callers use that the list above did not hold.
        Invalid = 3, EnhancedInvalid = 4, enValTSpecial = 5
    }
}
