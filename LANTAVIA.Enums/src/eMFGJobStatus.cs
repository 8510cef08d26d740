/// <summary>
/// Main states are -1 and 1–6, and component stages are 7–11; the default 0 has no name.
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
    // Component stages of a job.
    ComponentAllocating = 7, WaitingForComponents = 8, PartPicked = 9, ComponentInProgress = 10,
    PartComplete = 11
}
