/// <summary>
/// Pick and putaway processing scope; None is one, so zero is unnamed.
/// </summary>
public enum eRMS_PickPutawayProcess
{
    None            = 1,
    StorageUnits    = 2,
    All             = 3
}
