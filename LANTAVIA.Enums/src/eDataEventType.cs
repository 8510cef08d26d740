/// <summary>
/// Four event kinds numbered 1–4; a zero default value has no name.
/// </summary>
public enum eDataEventType
{
    Logon = 1,
    Logoff = 2,
    StartRest = 3,
    EndRest = 4,
}
