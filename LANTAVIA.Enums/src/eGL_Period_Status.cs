/// <summary>
/// Period states numbered 0–2; FUTURE is 0, so an unset value reads FUTURE.
/// </summary>
public enum eGL_Period_Status
{
    FUTURE = 0,
    OPEN = 1,
    CLOSED = 2,
}
