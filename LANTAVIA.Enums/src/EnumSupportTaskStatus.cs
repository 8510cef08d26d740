/// <summary>
/// Two task states; Open is 0, so a value that is never set reads Open.
/// </summary>
public enum EnumSupportTaskStatus
{
    Open = 0,
    Closed = 1,
}
