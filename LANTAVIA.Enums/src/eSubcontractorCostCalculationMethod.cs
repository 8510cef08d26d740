public enum eSubcontractorCostCalculationMethod
{
	/// <summary>
	/// RouteCode is 0, so it is the default.
	/// </summary>
	RouteCode = 0,
	Proportional = 1,
	PieceRate = 2,
	// Members the callers use that the list above did not hold.
	Standard = 3, FreightChargeDivCommissionRate = 4, PieceRateChargesPlusFreight = 5		
}
