/// <summary>
/// Pick and putaway job states; Cancelled sits apart at nine.
/// </summary>
public enum eRMS_PickPutawayStatus
{
    Process         = 1,
    Open            = 2,
    Complete        = 3,
    Cancelled       = 9
}
