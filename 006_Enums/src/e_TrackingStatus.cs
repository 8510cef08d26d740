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
    eNotDelivered = NotDelivered        
}
