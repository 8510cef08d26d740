/// <summary>
/// Two schemes, STD 1 and BFM 2; 0 has no name.
/// </summary>
public enum eFatigueScheme
{
    STD = 1,
    BFM = 2,
}
