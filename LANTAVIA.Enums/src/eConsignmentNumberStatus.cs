/// <summary>
/// Three number states numbered 1–3; the default 0 is none of them.
/// </summary>
public enum eConsignmentNumberStatus
{
    Available = 1,
    Used = 2,
    Cancelled = 3,
}
