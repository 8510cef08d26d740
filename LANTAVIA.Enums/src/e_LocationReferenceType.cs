namespace LANTAVIA.Enums;

public enum e_LocationReferenceType
{
    /// <summary>
    /// Entered is 6, in among the location roles; the values are stored, so keep them.
    /// </summary>
    Pickup                      = 1,
    Destination                 = 2,
    Warehouse_Depot             = 3,
    Manifest                    = 4,
    OnForwarding                = 5,
    Entered                     = 6,
    ContainerPickupPoint        = 7,
    ContainerReturnPoint        = 8,
    // Names the callers use for the members above.
    Depot = Warehouse_Depot,
    // Members the callers use that the list above did not hold.
    ConsigClass = 9
}
