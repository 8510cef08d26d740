namespace LANTAVIA.Enums.CustomerOrder;

public enum eCustOrdPhysicalStatus
{
    /// <summary>
    /// Numbers are not in process order: InTransit is 9, after Delivered and Cancelled, so do not
    /// compare statuses by value to judge progress.
    /// </summary>
    Entered             =  1,
    Confirmed           =  2,
    PickJobGenerated    =  3,
    PartPicked          =  4,
    Picked              =  5,
    Despatched          =  6,
    Delivered           =  7,
    Cancelled           =  8,
    InTransit           =  9,
    Exception           =  10,
    Merged              =  11,
    // Names the callers use for the members above.
    eDespatched = Despatched,
    // Names the callers use for the members above.
    Order_Despatched = Despatched, Order_Picked = Picked, PartialPicked = PartPicked,
    Void = Cancelled,
    // Members the callers use that the list above did not hold.
    Picked_Released_Outstanding = 12, Standby = 13, Unpicked = 14, OpenOriginal = 15,
    Partial_Intransit = 16, Partial_Manifested = 17, InputAtDepot = 18, Allocated = 19,
    PartiallyAllocated = 20, ImportDeferred = 21, Picking = 22, AwaitingPicking = 23,
    AwaitingTransfer = 24, FullyPresent = 25, PickedAutoComplete = 26, DespatchSingle = 27,
    WithDD = 28, Completed = 29, Started = 30,
    PARTIALLY_PICKED_IN_QUEUE = 31, AWAITING_STOCK = 32, READY_TO_DESPATCH = 33
}
