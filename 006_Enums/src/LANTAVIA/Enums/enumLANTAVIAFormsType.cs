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
        lantaviaClientSpecific = 11
    }
}
