public enum eSubcontractorPaymentStatus
{
    /// <summary>
    /// Entered is 0, so it is the default.
    /// </summary>
    Entered         = 0,
    Invoiced        = 1,
    Cancelled       = 2,
    NoRCTIRequired  = 3,
    // Names the callers use for the members above.
    Not_Invoiced = Entered
}
