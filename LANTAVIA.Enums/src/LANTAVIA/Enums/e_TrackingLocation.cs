namespace LANTAVIA.Enums;

/// <summary>
/// Locations of a consignment line on its way (parameter TRACKING_LOCATION, matched on NumField1).
/// The callers name it under several spellings (eTrackingLocationTypes, eTRACKING_LOCATION,
/// eConsignmentLocation, ...); they all point here.
/// </summary>
public enum e_TrackingLocation
{
    Sender = 1,
    Receiver = 2,
    Depot = 3,
    StartDepot = 4,
    EndDepot = 5,
    ProposedDepot = 6,
    SortBin = 7,
    InHub = 8,
    Manifest = 9,
    Runsheet = 10,
    Collection = 11,
    Delivery = 12,
    OutForDelivery = 13,
    Load = 14,
    Unload = 15,
    Through = 16,
    Remove = 17,
    CNP = 18,
    DropOffCustomer = 19,
    // Names the callers use for the members above.
    Collect = Collection, Deliver = Delivery,
}
