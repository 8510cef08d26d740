/// <summary>
/// Cancelled = 0 here, so a default value reads as Cancelled.
/// </summary>
public enum eJournalReviewProcessStatus
{
    Cancelled = 0,
    Entered = 1,
    Approved = 2,
    Posted = 3,
    Imported = 4,
    Corrected = 5,
    Correcting = 6,
    Correcting_Posted = 7,
    // Members the callers use that the list above did not hold.
    NEW_UNIDENTIFIED_DOCUMENT = 8, NEW_IDENTIFIED_DOCUMENT = 9, PREVIEW = 10,
    MANUAL_CORRECTION_PASSED = 11
}
