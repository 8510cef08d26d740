namespace LANTAVIA.Enums
{
    /// <summary>
    /// Starts at 1, so 0 has no name.
    /// </summary>
    public enum eValStdText
    {
        EMPTY = 1,
        NOTEMPTY = 2,
        // Names the callers use for the members above. As in EValAdvText, a member names the
        // fault it refuses: EMPTY refuses an empty text, NOTEMPTY a text that is not empty
        // (clsCommonFunctions.ValidateStdText tests Invalid and MustEmpty).
        Invalid = EMPTY, strTextNotEmpty = EMPTY, MustEmpty = NOTEMPTY,
        // Members the callers use that the list above did not hold.
        EnhancedInvalid = 4, enValTSpecial = 5
    }
}
