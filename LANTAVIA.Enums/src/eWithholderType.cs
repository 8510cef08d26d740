/// <summary>
/// Withholder kind: Personal is one and Company is two.
/// </summary>
public enum eWithholderType
{
	Personal    = 1,
	Company     = 2
}
