namespace LANTAVIA.Enums
{
    /// <summary>
    /// The LANTAVIA kinds start at 10, so 2 to 9 have no name.
    /// </summary>
    public enum enumLANTAVIAFormsType
    {
        Unknown = 0,
        CustomisedByClient = 1,     // We don't offer this
        lantaviaDefault = 10,
        lantaviaClientSpecific = 11,
        // Members the callers use that the list above did not hold.
        Standard = 12, eConsignment_pdf = 13, User = 14
    }
}
