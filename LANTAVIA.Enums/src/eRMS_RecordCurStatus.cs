public enum eRMS_RecordCurStatus
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Receipted       = 1,
    InStorage       = 2,
    Picked          = 3,
    SignedOut       = 4,
    Transfer        = 5,
    Movement        = 6,
    Picking         = 7,
    PutAway         = 8,
    TransferPick    = 9,
    Disposed        = 10,
    // Names the callers use for the members above.
    In_Warehouse = InStorage,
    // Members the callers use that the list above did not hold.
    Unassigned = 11
}
