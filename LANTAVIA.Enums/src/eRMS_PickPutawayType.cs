/// <summary>
/// Kind of pick or putaway entry; Putaway is zero and so the default.
/// </summary>
public enum eRMS_PickPutawayType
{
    Putaway         = 0,
    Reservation     = 1,
    Transfer        = 2
}
