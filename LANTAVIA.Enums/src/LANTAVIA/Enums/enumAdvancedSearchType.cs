namespace LANTAVIA.Enums
{
    /// <summary>
    /// No numbers are written, so Auto is 0 and is the default. List is 1.
    /// </summary>
    public enum enumAdvancedSearchType
    {
        /// <summary>
        /// The compare will be auto decided
        /// </summary>
        Auto,
        /// <summary>
        /// The compare will be generated from a value list
        /// </summary>
        List,
        // Members the callers use that the list above did not hold.
        Criteria = 2, Feedback = 3
    }
}
