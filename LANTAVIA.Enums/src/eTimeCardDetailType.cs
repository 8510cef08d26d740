/// <summary>
/// Source of a time card detail: Unknown at zero, or TouchScreen.
/// </summary>
public enum eTimeCardDetailType
{
    Unknown         = 0,
    TouchScreen     = 1
}
