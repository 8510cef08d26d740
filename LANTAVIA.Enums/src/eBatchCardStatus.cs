/// <summary>
/// Cancelled = -1 sits below every active status; 0 is not a member.
/// </summary>
public enum eBatchCardStatus
{
    Cancelled = -1,
    Entered = 1,
    Completed = 2,
    InProgress = 3,
    Forecast = 4,
    Updated = 5,
    Proposed = 6,
    ForecastProposed = 7,
    // Names the callers use for the members above.
    eCompleteBatchCardStatus = Completed, eInProductionBatchCardStatus = InProgress,
    Created = Entered, Produced = Completed,
    // No status yet; 0 has no other name.
    NotSet = 0,
    // Members the callers use that the list above did not hold.
    PENDING = 8, SCHEDULED = 9, Forced = 10, Hold = 11, Schedule = 12,
    eClosedBatchCardStatus = 13, eConfirmedBatchCardStatus = 14,
    RELEASED_FOR_USE = 15
}
