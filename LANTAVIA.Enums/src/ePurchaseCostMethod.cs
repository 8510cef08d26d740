/// <summary>
/// 1st implementation:
/// 
/// All values < 0 the the cost is stored in the corresponding PO cost line
/// 
/// ID < 0
/// Cost calculated at entry
/// Cost linked to PO 
/// Hard defined
/// 
/// ID > 0
/// Calculated at receipt
/// Not linked to PO
/// Judgement from accountant to determine how it will be allocated
/// 
/// 2nd implementation:
/// All values < 0
/// Value/cost is passed from 3rd party system, or purchase invoice/credit note is manually entered then ->entered against PO (phase 2)
/// 
/// 3rd implementation:
/// Calculated at receipt based on PO costs and user defined distribution method
/// </summary>
public enum ePurchaseCostMethod
{
	/// <summary>
	/// Negative values mark costs held on the matching PO cost line; positive values are calculated
	/// at receipt, so sign tests depend on keeping these below zero.
	/// </summary>
	IsPurchaseValue	                            =	-1,
	IsPurchaseCosts	                            =	-2,
	IsPurchaseCosts3rdParty	                    =	-3,
	/// <summary>
	/// Percentage methods start at 1; they take the cost as a percentage of a base value rather
	/// than a fixed rate.
	/// </summary>
	PercentOnProductCost		                =   1,
	PercentOnProductPlusOrderCosts	            =	2,
	PercentOnCostsSubTotal		                =   3,
	/// <summary>
	/// Rate methods start at 21, leaving a gap after the percentage group; there is no value 25.
	/// </summary>
	RatePerOrder		                        =	21,
	RatePerOrderLine		                    =   22,
	RatePerProductNumber                        =	23,
	RatePerUnit                                 =	24,
	RatePerWeightUnit                           =	26,
	RatePerVolumeUnit                           =	27,
	RatePerLengthUnit                           =	28,
	// Names the callers use for the members above.
	Weight = RatePerWeightUnit, Volume = RatePerVolumeUnit, Length = RatePerLengthUnit,
	// Members the callers use that the list above did not hold.
	ExtCostofItemsFromPO = 29, ExtChargeTotal = 30, TotalCost = 31, PercentOfCostOfGoods = 32,
	PercentofTotalCost = 33, PercentOfpreviousLevels = 34, FlatRate = 35, NumOfLines = 36,
	Qty = 37
}

/// <summary>
/// Note3 bit O  1=Stock Order, 2=Sundry Order, 3=LabTest, 4 = Works Order
/// </summary>
public enum ePurchaseOrderType
{
	StockOrder          = 1,
	SundryOrder         = 2,
	LabTest             = 3,
	Works               = 4,
	Repair              = 5,
	Special             = 6,
    /// <summary>
    /// Values run from 1 to 11 with no gaps, and the numbers are stored, so new types must take new
    /// numbers.
    /// </summary>
    IndirectMaterials   = 7,
    IndirectSpecial     = 8,
    Indent              = 9,
    StockTransfer       = 10,
	// Names the callers use for the members above.
	eTransfer = StockTransfer,
	// Members the callers use that the list above did not hold.
	eCash = 11
}

/// <summary>
/// Note3 bit R   1 = Entered, 2 = Receipted, 3 = Cancelled, 4 = Authorised...5 = Forecast...6 = Part Received
/// </summary>
public enum ePurchaseOrderStatus
{
    Entered         = 1,
    Receipted       = 2,
    Cancelled       = 3,
    Authorised      = 4,
    Forecast        = 5,
    PartReceived    = 6,
    // Members the callers use that the list above did not hold.
    CONFIRMED = 7, PRE_AUTHORISED = 8,
    AllocatedToHeader = 9
}

/// <summary>
/// Processing mode for Purchase order
/// </summary>
public enum ePurchaseOrderProcessMode
{
	PurchaseOrder   = 1,
	PurchaseReceipt = 2,
	Forecast		= 3
}

/// <summary>
/// Entered, Updated and Cancelled share the numbers 1 to 3 with the start of ePurchaseOrderStatus,
/// but the two enums are separate, so never cast between them.
/// </summary>
public enum ePurchaseOrderCostUpdateStatus
{
	Entered		= 1,
	Updated		= 2,
	Cancelled	= 3
}

public enum ePurchaseCreditProcessMode
{
	Credit		= 1,
	Despatch	= 2,
	Invoice		= 3
}

/// <summary>
/// Note3 bit T   1= Entered, 2=Requested,...3 =Accepted, 4 = pick job generated...5=Invoiced, 6 = despatch...7=Completed...8=Cancelled
/// </summary>
public enum ePurchaseCreditStatus
{
	/// <summary>
	/// There is no value 5 here, unlike the other credit and order status lists, so a stored 5 has
	/// no name.
	/// </summary>
	Entered				= 1,
	Requested			= 2,
	Accepted			= 3,
	PickJobGenerated	= 4,
	Despatched			= 6,
	Completed			= 7,
	Cancelled			= 8,
	// Members the callers use that the list above did not hold.
	ReadyToPrint = 9, InProgress = 10, None = 0, NoChange = 11
}

/// <summary>
/// Note3 bit AI 1= Entered, 2=Priced, 3=Ready to Invoice...4=PreInvoice, 5 = Invoiced, 6 = Cancelled
/// </summary>
public enum ePurchaseOrderFinStatus
{
	Entered			            = 1,
	Priced			            = 2,
	ReadyToInvoice	            = 3,
	PreInvoice		            = 4,
	Invoiced		            = 5,
	Cancelled		            = 6,
	// Names the callers use for the members above.
	AwaitingInvoice = ReadyToInvoice
}
public enum ePurchaseCreditFinStatus
{
    Entered                     = 1,
    Priced                      = 2,
    ReadyToInvoice              = 3,
    PreInvoice                  = 4,
    Invoiced                    = 5,
    Cancelled                   = 6,
    // Names the callers use for the members above.
    AwaitingInvoice = ReadyToInvoice
}

public enum ePurchaseCreditCharged
{
	Customer = 1,
	Supplier = 2,
	// Members the callers use that the list above did not hold.
	undefined = 0
}

public enum ePurchasePriceCalcType
{
	SupercededProduct	                    = 1,
	BillOfMaterials		                    = 2,
	SteppedPurchase		                    = 3,
	CurrencyConversion	                    = 4
}

public enum ePurchasePriceFOC
{
	/// <summary>
	/// FOCNone is 0, the default for an unset field, so an unassigned value reads as no
	/// free-of-charge rule.
	/// </summary>
	FOCNone	    = 0,
	FOCPerUnit	= 1,
	FOCPerOrder	= 2
}

public enum ePurchaseRequestLineStatus
{
    Entered = 1,
    Approved = 2,
    Completed = 3,
    Cancelled = 4
}

public enum ePurchaseRequestProcessMode
{
    PurchaseRequest = 1,
    PurchaseApproval = 2
}

public enum ePurchaseRequestStatus
{
    Entered = 1,
    Approved = 2,
    Completed = 3,
    Cancelled = 4
}

public enum ePurchaseRequestType
{
    StockRequest = 1,
    SundryRequest = 2
}
