/// <summary>
/// One document kind, BatchCard at 1; 0 matches no member.
/// </summary>
public enum ePackageDetailImportDocumentType
{
    BatchCard = 1,
}
