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
}
