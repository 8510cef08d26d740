/// <summary>
/// The negative values Pending, Exception and Cancelled sit below Entered = 0, so a "&gt;= 0" test
/// leaves them out. After 15 the numbering jumps to 20 and then 30 to 32, so it is not contiguous.
/// </summary>
public enum eConsignOperStatus
{
    Pending = -3,
    Exception = -2,
    Cancelled = -1,
    Entered = 0,
    Scheduled = 1,
    Confirmed = 2,
    Manifested = 3,
    Arrived = 4,
    Delivered = 5,
    POD = 6,
    NoPOD = 7,
    AccountingOnly = 8,
    StuckUp = 9,
    OnHold = 10,
    ContainersRequired = 11,
    ContainersSupplied = 12,
    ContainerReturnRequired = 13,
    UnableToPickUp = 14,
    UnableToDeliver = 15,
    Runsheet = 20,
    WebDraft = 30,
    WithOnforwarder = 31,
    InProgress = 32,
    // Names the callers use for the members above.
    Booked = Entered, Deleted = Cancelled, OnForward = WithOnforwarder, OnBoard = Manifested,
    InComplete = Pending,
    // Names the callers use for the members above.
    WEB_DRAFT = WebDraft,
    // Names the callers use for the members above.
    OnWithForwarder = WithOnforwarder, PODDone = POD,
    // Members the callers use that the list above did not hold.
    OutForDelivery = 33, InTransit = 34, IsAtDepot = 35, PENDING_CONSOLIDATE = 36,
    AtCollectionPoint = 37, AtDeliveryPoint = 38, AtDriverStock = 39, InputAtDepot = 40,
    Collected = 41, HELD = 42, IN_TRANSIT = InTransit, OUT_ON_DELIVERY = 44, PART_DELIVERD = 45,
    Staging = 46, LossNoAuth = 47, In_ = 48, Outgoing = 49, RECEIVED_AT_DEPOT = 50,
    PENDING_CONS_APPROVAL = 51, OutStanding = 52, Returned = 53, InTransitToCustomer = 54,
    AwatingConsignmentTransferManifest = 55, AwatingDeliveryByPalletsWrappedInPlastic = 56,
    NotPickedUp = 57, Placed = 58, Complete = 59, Deposited = 60, NoChange = 61, Raised = 62,
    IMPORTED = 63, RATE_REQUEST = 64, Delivering = 65, AWAITING_MANIFEST = 66, BACKORDER = 67,
    PLANNED_For_PickupOrDelivery = 68, PART_PLANNED_For_PickupOrDelivery = 69, Delivery = 70,
    InWarehouse = 71, Void = 72, Pickup = 73,
    PickedUp = 74, Available = 75, UNLOADED_ONPALLET = 76
}
