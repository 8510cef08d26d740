/// <summary>
/// Four SSCC prefix sources or settings, numbered one to four.
/// </summary>
public enum eSSCCPrefix
{
    Subcontractor       = 1,
    Debtor              = 2,
    Prefix              = 3,
    MaxNumberUsed       = 4
}
