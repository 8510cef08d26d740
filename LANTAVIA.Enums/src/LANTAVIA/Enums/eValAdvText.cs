namespace LANTAVIA.Enums
{
    public enum EValAdvText //enumNumValAdvText
    {
        /// <summary>
        /// The values are stored, so keep them.
        /// </summary>
        EMPTY = 1,
        NOTEXIST = 2,
        BOTH = 3,
        // Names the callers use for the members above.
        CheckForValidID = NOTEXIST, Unmatched = NOTEXIST, ValAdvText_NotNull = EMPTY,
        AllInvalid = BOTH, Invalid = EMPTY
    }
}
