/// <summary>
/// Sales	/ Customer Order	:Status Physical
/// </summary>
public enum eSalesOrdPhysicalStatus
{
    /// <summary>
    /// The values are stored by number, so append new states after InTransit 10 rather than
    /// renumbering.
    /// </summary>
    Entered			    = 1,
    Confirmed		    = 2,
    PickJobGenerated    = 3,
    PartPicked		    = 4,
    Picked			    = 5,
    Despatched		    = 6,
    Delivered		    = 7,
    Cancelled		    = 8,
    Forecast		    = 9,
    InTransit           = 10,
    // Names the callers use for the members above.
    eORDER_DESPATCHED = Despatched,
    // Members the callers use that the list above did not hold.
    Quote = 11, eAWAITING_DESPATCH = 12, ABSORBED_PRODUCTION = 13, CREATE_NEW = 14,
    NOT_APPROVED = 15, Picking = 16, CreditHold = 17, Ready = 18, Unknown = 0,
    PARTIAL_DESPATCH = 19, SELLER_REQUEST_STOCK = 20, AWAITING_STOCK = 21, SHIP_OK = 22,
    NEW_ORDER = 23,
    Invoiced = 24, Authorised = 25, Purchasing = 26, DispatchAdviceReceived = 27
}
