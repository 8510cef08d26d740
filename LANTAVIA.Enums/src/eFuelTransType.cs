/// <summary>
/// Bowser is 1 and Purchase is 2; 0 matches neither.
/// </summary>
public enum eFuelTransType
{
    Bowser = 1,
    Purchase = 2,
}
