/// <summary>
/// One directory kind, Consignment at 1; the default 0 has no name.
/// </summary>
public enum eImportDirectoryType
{
    Consignment = 1,
}
