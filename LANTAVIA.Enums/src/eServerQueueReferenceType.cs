public enum eServerQueueReferenceType
{
	/// <summary>
	/// CustomerOrder 1 and SalesOrder 10 are distinct codes; queue entries keep whichever number
	/// was written.
	/// </summary>
	CustomerOrder			    = 1,
	StockOrder				    = 2,
	CustomerOrderBulkPick	    = 3,
	LabelVerification		    = 4,
	ReallocateReservations	    = 5,
	Consignment				    = 6,
	PurchaseOrder			    = 7,
	StockMovementJob		    = 8,
	SalesOrderBulkPickSlip	    = 9,
    SalesOrder                  = 10,
	// Names the callers use for the members above.
	eStockOrder = StockOrder, eCustomerOrder = CustomerOrder, eConsignment = Consignment,
	eSalesOrder = SalesOrder,
	// Names the callers use for the members above.
	SalesOrderBulkSlip = SalesOrderBulkPickSlip, StockMovement = StockMovementJob,
	ConsignmentID = Consignment,
	// A stock order's receipt: the queue's processing takes it where the stock order stands, and
	// its repricing reprices the stock order.
	Receipt = StockOrder
}
