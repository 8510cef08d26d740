/// <summary>
/// Till processing modes: balancing, or adjusting by adding or removing.
/// </summary>
public enum eTill_ProcessMode
{
    Balance         = 1,
    Adjust_Add      = 2,
    Adjust_Remove   = 3
}
