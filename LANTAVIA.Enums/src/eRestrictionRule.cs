/// <summary>
/// Restriction rule, one to three: All, Majority or AtLeast1.
/// </summary>
public enum eRestrictionRule
{
	All         = 1,
	Majority    = 2,
	AtLeast1    = 3
}
