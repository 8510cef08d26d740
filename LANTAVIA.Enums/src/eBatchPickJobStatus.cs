/// <summary>
/// Two job states, PickGenerated 1 and Issued 2; 0 has no name.
/// </summary>
public enum eBatchPickJobStatus
{
    PickGenerated = 1,
    Issued = 2,
}
