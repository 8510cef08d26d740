/// <summary>
/// Entered is 1 and Despatched is 2; the default 0 is neither.
/// </summary>
public enum ePalletLoadStatus
{
    Entered = 1,
    Despatched = 2,
}
