/// <summary>
/// Side of a carriage: Left is one and Right two, with no zero member.
/// </summary>
public enum eRMS_CarriageType
{
    Left    = 1,
    Right   = 2
}
