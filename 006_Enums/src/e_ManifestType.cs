public enum e_ManifestType
{
    /// <summary>
    /// Values 5 to 8 cover empty-container moves and 9 to 13 cover depot moves; the values are
    /// stored, so keep them.
    /// </summary>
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
    Linehaul = Line_Haul
}
