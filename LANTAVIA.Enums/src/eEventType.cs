/// <summary>
/// Event kinds are grouped by number: 1–17 follow a consignment from creation through pickup,
/// linehaul and depot scans to delivery, 100–104 cover customer orders and 200–203 stock orders.
/// Members appended after that continue at 204–233 whatever their group, so Pickup (206) differs
/// from PickupCompleted (6) and Putaway (219) differs from PutawayIssued (203). CONSIGNMENT_CREATED
/// and StockOrder_Receipted alias 1 and 202, so ToString may return either name. None is 0; values
/// such as 18–99 and 105–199 have no name.
/// </summary>
public enum eEventType
{
    None = 0,
    ConsignmentCreated = 1,
    AddedToLocalManifestForPickup = 2,
    InTransitToPickup = 3,
    PickupAcknowledgedOnPDA = 4,
    DriverArrivedAtPickupLocation = 5,
    PickupCompleted = 6,
    UnableToPickup = 7,
    AddedToLineHaulManifest = 8,
    ScannedOntoLinehaulManifest = 9,
    ScannedIntoDepot = 10,
    AddedToLocalManifestForDelivery = 11,
    ScannedOntoLocalManifest = 12,
    InTransitForDelivery = 13,
    DriverArrivedAtDeliveryLocation = 14,
    DeliveryCompleted = 15,
    UnableToDeliver = 16,
    ScannedOntoTransportPackage = 17,
    CustomerOrderCreated = 100,
    CustomerOrderAllocatedForPicking = 101,
    CustomerOrderPicked = 102,
    CustomerOrderDespatched = 103,
    CustomerOrderCompleted = 104,
    StockOrderCreated = 200,
    StockOrderPickedUp = 201,
    StockOrderReceipted = 202,
    PutawayIssued = 203,
    // Names the callers use for the members above.
    CONSIGNMENT_CREATED = ConsignmentCreated, StockOrder_Receipted = StockOrderReceipted,
    // Members the callers use that the list above did not hold.
    Generic = 204, Charge = 205, Pickup = 206, InTransit = 207, InProcess = 208, Delivery = 209,
    DeliveryRun = 210, LinehaulDepart = 211, LinehaulArrive = 212, StockOrderAdded = 213,
    StockOrderClosed = 214, CustomerOrderAdded = 215, CustomerOrderClosed = 216,
    CreateStockOrder = 217, ChangeCurrentWarehouse = 218, Putaway = 219,
    WarehouseLocationChange = 220, CreateConsignment = 221, CreateCustomerOrder = 222,
    TaskCompleted = 223, NoPickupQty = 224, NoPickupZero = 225, NoPickupOvers = 226,
    ExchangeableItemCollected = 227, ConsignPickupUndelivered = 228,
    StockTransferToDespatchArea = 229, TransportPackageAddToOutboundManifest = 230,
    TransportPackageAddToLinehaulManifest = 231, PUTAWAY_COMPLETED = 232,
    Tbl_Event_ConsignmentPODed = 233
}
