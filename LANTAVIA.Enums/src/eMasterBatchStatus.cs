/// <summary>
/// Value 5 is unused; Cancelled = -1; 0 is not a member.
/// </summary>
public enum eMasterBatchStatus
{
    Cancelled = -1,
    Forecast = 1,
    Scheduled = 2,
    InProgress = 3,
    Completed = 4,
    Proposed = 6,
    ForecastProposed = 7,
    // Members the callers use that the list above did not hold.
    Forced = 8, Hold = 9, Awaiting_Batch_Cards = 10, PENDING = 11, Ready = 12,
    EXTRA = 13
}
