/// <summary>
/// Cancelled = -1 sits below Entered = 1; 0 is not a member.
/// </summary>
public enum eMFGJobStatus
{
    Cancelled = -1,
    Entered = 1,
    Scheduled = 2,
    InProgress = 3,
    OnHold = 4,
    Completed = 5,
    Forecast = 6,
}
