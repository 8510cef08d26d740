/// <summary>
/// Three preferences numbered 1–3; the default 0 matches none of them.
/// </summary>
public enum eCubicPreference
{
    Dimensions = 1,
    Cubic = 2,
    Larger = 3,
}
