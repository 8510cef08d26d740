/// <summary>
/// Record activity states one to four, from Open to Destroyed.
/// </summary>
public enum eRMS_RecordActStatus
{
    Open        = 1,
    Closed      = 2,
    Archived    = 3,
    Destroyed   = 4
}
