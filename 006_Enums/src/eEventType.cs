/// <summary>
/// Consignment events use 1 to 17, customer orders start at 100 and stock orders and putaway at
/// 200. Each group has room to grow within its own block, which lines up with the eEventTypeGroup
/// values.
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
    CONSIGNMENT_CREATED = ConsignmentCreated, StockOrder_Receipted = StockOrderReceipted
}
