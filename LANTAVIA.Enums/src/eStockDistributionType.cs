public enum eStockDistributionType
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	SalesOrder				= 1,
	SalesOrderTransfer		= 2,
	PurchaseOrderReceived	= 3,
	PurchaseOrderTransfer	= 4,
	StockAdjustment			= 5,
	Stocktake				= 6,
	StockMovementFrom		= 7,
	StockMovementTo			= 8,
	StockRevaluation		= 9,
    PurchaseOrderInvoiced   = 10,
    // Members the callers use that the list above did not hold.
    PurchaseCreditNote      = 11
}
