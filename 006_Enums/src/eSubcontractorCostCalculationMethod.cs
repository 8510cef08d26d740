public enum eSubcontractorCostCalculationMethod
{
	/// <summary>
	/// RouteCode is 0, so it is the default.
	/// </summary>
	RouteCode = 0,
	Proportional = 1,
	PieceRate = 2,		
}
