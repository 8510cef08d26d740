/*
 * Numeric tracking states for an item or consignment. Many names are aliases that share a number
 * with another member. Members after 24 take the numbers above it, except where an alias reuses an
 * earlier value.
 */
namespace LANTAVIA.Enums;

public enum e_TrackingStatus
{
    /// <summary>
    /// The numbers do not follow the delivery sequence, for example Pickup is 1 and PickedUp is 14;
    /// values 16 to 24 track empty containers, so test by value, not by range.
    /// </summary>
    Pickup                  = 1,
    Proposed                = 2,
    Ready                   = 3,
    Notified                = 4,
    Active                  = 5,
    Delivered               = 6,
    Completed               = 7,
    Confirmed               = 8,
    POD_Required            = 9,
    NotDelivered            = 10,
    Scheduled               = 11,
    UnableToPickup          = 12,
    Returning               = 13,
    PickedUp                = 14,
    PickupInProgress        = 15,
    PickupEmpty             = 16,
    PickupEmptyInProgress   = 17,
    PickedUpEmpty           = 18,
    SupplyEmpty             = 19,
    ReturnEmpty             = 20,
    CollectEmpty            = 21,
    CollectEmptyInProgress  = 22,
    CollectedEmpty          = 23,
    EmptyInTransit          = 24,
    // Names the callers use for the members above.
    eUnableToPickup = UnableToPickup, eDelivered = Delivered, ePickedUp = PickedUp,
    /// <summary>
    /// Aliases share their target's number, so two names for one value cannot both be case labels
    /// in one switch. Calling ToString on such a value may return any of its names.
    /// </summary>
    eNotDelivered = NotDelivered,
    // Names the callers use for the members above.
    PickedUpByDriver = PickedUp, eContainerPickedUp = PickedUp, ItemNonDelivered = NotDelivered,
    Undelivered = NotDelivered,
    // Members the callers use that the list above did not hold.
    WaitingForDispatch = 25, WaitingForLoading = 26, WaitingForDeparture = 27,
    eOpenToDeliver = 28, eOpenToReturn = 29, eConfirmedReturn = 30, eConfirmedReturnLate = 31,
    eContainerActive = 32, eContainerActiveLate = 33, OutForDelivery = 34, DepotInbound = 35,
    /// <summary>
    /// ScanIntoDepot and DepotReceived both equal Delivered 6 and get no number of their own, so a
    /// stored 6 reads back as any of these names; 36 and 38 have no name.
    /// </summary>
    ScanIntoDepot = Delivered, Collecting = 37, DepotReceived = Delivered, CancelledInTransit = 39,
    LinehaulArrival = 40, LinehaulDeparture = 41, ItemsReturnedToDepot = 42,
    ItemsAwaitingReturnToDepot = 43, InterstateManifest = 44, Not_PickedUp_By_Driver = UnableToPickup,
    eOpenToPickup = 46, eOpenToPickupLate = 47, eDriverWarehouse = 48, eAtDepot = 49,
    /// <summary>
    /// eInTransit refers to InTransit, which is declared three lines below as 66. C# allows this
    /// forward reference, so eInTransit is 66, not a new number.
    /// </summary>
    eInTransit = InTransit, eDeliveredLate = 51, eCancelled = 52, eOnHold = 53, eLost = 54,
    RedeliveryinProgress = NotDelivered, AtDestination = 56, ToBeProcessed = 57, GOB = 58,
    InTransitToDepot = 59, CNPOperational = 60, WaitingForDispatchOffsite = 61, DroppedOff = 62,
    DroppedOffSwap = 63, ScanOntoStage = 64, Loaded = 65, InTransit = 66, OnStageAtDepot = 67,
    ScanIntoDepotNM = 68, ScanOntoStageNM = 69, TransportValueAdded = Delivered, PickupPerformed = PickedUp,
    /// <summary>
    /// PickupPerformed, BackloadPickupPerformed and DeliveryPerformed all equal PickedUp 14, and
    /// TransportValueAdded equals Delivered 6, so comparisons cannot tell them apart; 70 to 74 have
    /// no name.
    /// </summary>
    BackloadPickupPerformed = PickedUp, DeliveryPerformed = PickedUp, NotPickedUp = UnableToPickup, InProgress = 75,
    PendingCancellation = 76, PartialCompleted = 77, PartialActive = 78,
    FollowThisIsCreated = 79, FollowThisIsPrinted = 80,
    Bagging = 81, Palletised = 82, ForSortation = 83, PartDelivered = 84, Received = 85,
    ReturnedToRecipient = 86, ReadyToPick = 87, FIRSTAVAIL = 88,
    TASK_COMPLETED_AWAITING_LOADING = 89, TASK_COMPLETED_AWAITING_RETURN = 90,
    DEPOT_RUN_COMPLETED = 91, SUB_MANIFEST_LOADED = 92, SUB_MANIFEST_UNLOADED = 93,
    SUB_MANIFEST_THROUGH_COMPLETE = 94, IN_HUB = 95, TRAILER_RECEIVED = 96,
    RemovedFromBreakBulkBins = 97, TrailerClosed = 98, CollectedByAgent = 99,
    /// <summary>
    /// DNL 101 is the highest value; give new states numbers above it or from the unnamed gaps,
    /// never a number already stored.
    /// </summary>
    DirectedToDepot = 100, DNL = 101        
}
