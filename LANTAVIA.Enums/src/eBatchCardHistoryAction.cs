/// <summary>
/// Seven history actions numbered 1–7; 0 matches none of them.
/// </summary>
public enum eBatchCardHistoryAction
{
    Created = 1,
    Updated = 2,
    Completed = 3,
    Cancelled = 4,
    PartialCompletion = 5,
    CostUpdate = 6,
    ReverseCompletion = 7
}
