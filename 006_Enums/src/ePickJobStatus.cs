/// <summary>
/// Starts at 1; 0 is not a status.
/// </summary>
public enum ePickJobStatus
{
    PickGenerated = 1,
    Issued = 2,
}
