/// <summary>
/// Numbers manifest kinds: pickup, line haul and delivery, empty container movements and depot
/// transfers from 1 to 13. Further kinds follow from 14 to 47 with no gaps.
/// </summary>
public enum e_ManifestType
{
    Pickup                      = 1,
    Line_Haul                   = 2,
    Delivery                    = 3,
    ManifestActivity            = 4,
    PickupEmptyContainer        = 5,        
    SupplyEmptyContainer        = 6,
    CollectEmptyContainer       = 7,
    ReturnEmptyContainer        = 8,
    DeliverToDepot              = 9,
    CollectFromDepot            = 10,
    PickupToAlternativeDepot    = 11,
    LocalManifestDepotToDepot   = 12,
    DeliverDirect               = 13,
    // Names the callers use for the members above.
    Linehaul = Line_Haul,
    // Names the callers use for the members above.
    emtPickup = Pickup, Inter_Depot_Transfer = LocalManifestDepotToDepot,
    /// <summary>
    /// DirectDelivery and DirectDel both equal DeliverDirect, which is 13; emtDelivery equals
    /// Delivery, which is 3.
    /// </summary>
    DirectDelivery = DeliverDirect, DirectDel = DeliverDirect, emtDelivery = Delivery,
    // Members the callers use that the list above did not hold.
    LastMile = 14, Transfer = 15, CollectionByLinehaul = 16, InboundBackload = 17,
    CollectionByCustomer = 18, Receival = 19, VanToVanTransfer = 20, Run = 21,
    DeliveryCollection = 22, Unloading = 23, Consignment = 24, emtPickupOrDelivery = 25,
    FirstLeg = 26, Intransit = 27, PreManifest = 28, VanTransfer = 29, CollectionManifest = 30,
    DeliveryManifest = 31, StockTransfer = 32, Security = 33, Tanker = 34,
    WOAfterCustomerPickup = 35, CustomerPickup = 36, GOB = 37, DestinationDeliveryRun = 38,
    DestinationPickupRun = 39, ProvisionalSignOff = 40, StandardDeparture = 41,
    /// <summary>
    /// Collection is its own value here, 45, and does not alias Pickup.
    /// </summary>
    ProofOfDelivery = 42, Urgent = 43, Outbound = 44, Collection = 45,
    DeliveryTail = 46, AutoDelivery = 47
}
