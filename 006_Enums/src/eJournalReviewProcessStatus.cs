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
}
