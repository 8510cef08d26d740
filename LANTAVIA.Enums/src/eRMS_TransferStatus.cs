public enum eRMS_TransferStatus
{
    /// <summary>
    /// Cancelled is negative so it sorts below every live state; 5 and 6 are unused.
    /// </summary>
    Cancelled       = -1,
    Transfer        = 1,
    InTransit       = 2,
    PickTransfer    = 3,
    PickMovement    = 4,
    InProgress      = 7,
    Receipted       = 8,
    Completed       = 9,
    // Names the callers use for the members above.
    Canceled = Cancelled,
    // Members the callers use that the list above did not hold.
    Complete3 = 10, Complete1 = 11, Pending_Pick_Putaway = 12, Complete_Pick_Putaway = 13,
    Incomplete_Pick_Putaway = 14, Incomplete_Transfer = 15
}
