/// <summary>
/// Open is 1 and Closed is 2; the default 0 is neither.
/// </summary>
public enum eCreditorAccountStatus
{
    Open = 1,
    Closed = 2,
}
