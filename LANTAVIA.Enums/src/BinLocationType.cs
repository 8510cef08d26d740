/// <summary>
/// No member is 0, so default(BinLocationType) is not a named location type.
/// </summary>
public enum BinLocationType
{
    Receipt = 1,
    Dispatch = 2,
    Storage = 3,
    Transit = 4,
    WorkInProgress = 5,
    CrossDock = 6,
    DropShip = 7,
    // Members the callers use that the list above did not hold.
    WIP = 8, enmWIP_Location = 9, Inventory_Adjustments = 10, Outstanding = 11,
    PickingArea = 12, PutawayArea = 13, LOADING_BAY = 14
}
