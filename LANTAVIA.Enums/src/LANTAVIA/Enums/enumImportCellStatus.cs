namespace LANTAVIA.Enums
{
    /// <summary>
    /// ValueNoMatch is 9, apart from the others, so 4 to 8 have no name.
    /// </summary>
    public enum enumImportCellStatus
    {
        Unknown = 0,
        ValueIsMapped = 1,
        ValueIsMatched = 2,
        ValueDirect = 3,                // A value per row was allowed from the import file instead of a consumption bind
        ValueNoMatch = 9,
        // Names the callers use for the members above.
        None = Unknown,
        // Members the callers use that the list above did not hold.
        MapRequired = 10, MapAssigned = 11, StillNeedsMatching = 12, MatchFound = 13,
        AlreadyHasId = 14
    }
}
