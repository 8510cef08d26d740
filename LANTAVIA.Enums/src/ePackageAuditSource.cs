/// <summary>
/// Starts at 1; 0 is not a source.
/// </summary>
public enum ePackageAuditSource
{
    EXE = 1,
    Server = 2,
    Web = 3,
    WebAPI = 4,
    Mobility = 5,
    // Members the callers use that the list above did not hold.
    EziLogisticNG = 6, PDA = 7, Manifest = 8
}
