public enum e_ManifestJobType
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Line_Haul       = 1,
    Local           = 2,
    // Names the callers use for the members above.
    Delivery = Local, LocalDelivery = Local, LineHaul = Line_Haul,
    // A job that is only costed, with no job type set.
    Costing = 0,
    // A pickup job.
    Pickup = 3,
    // Names the callers use for the members above.
    emjDelivery = Local, emjPickup = Pickup, jtPickup = Pickup, Collection = Pickup
}
