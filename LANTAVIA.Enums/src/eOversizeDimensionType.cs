/// <summary>
/// Four dimensions numbered 1–4; the default 0 is none of them.
/// </summary>
public enum eOversizeDimensionType
{
    Weight = 1,
    Length = 2,
    Height = 3,
    Width = 4,
}
