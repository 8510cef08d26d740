/// <summary>
/// Six groups numbered 1–6 without gaps; the default 0 has no name.
/// </summary>
public enum eMFGCostUpdateGroup
{
    Theoretical = 1,
    Actual = 2,
    Average = 3,
    Variance = 4,
    Current = 5,
    Recommended = 6,
}
