/// <summary>
/// Import states are 0–2 and 9; Imported is 0, so it is the default.
/// </summary>
public enum ePackageDetailImportStatus
{
    Imported = 0,
    Processed = 1,
    IncompleteNotForUse = 2,
    ErrorsEncoutered = 9,
}
