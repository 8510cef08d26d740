/// <summary>
/// Which grades a stocktake covers; All is zero and so the default.
/// </summary>
public enum eStocktakeGradeType
{
	All				= 0,
	UnGradedOnly	= 1,
	GradedOnly		= 2,
	SpecifiedGrade	= 3
}
