/// <summary>
/// Starts at 1; 0 (Null) is no status.
/// </summary>
public enum ePickJobStatus
{
    PickGenerated = 1,
    Issued = 2,
    // Members the callers use that the list above did not hold.
    WIP = 3, Null = 0, PrintSaveDone = 4
}
