/// <summary>
/// Undefined = 0 is the default scheduling type.
/// </summary>
public enum eBatchSchedulingType
{
    Undefined = 0,
    PlanOverManyDaysLeaveCurrent = 1,
    ForceIntoSingleShift = 2,
    MoveAnyExistingForward = 3,
    // Names the callers use for the members above.
    Not_Set = Undefined,
    // Members the callers use that the list above did not hold.
    MasterBatchSchedule = 4, eBatchCardsOnly = 5, eClearSchedules = 6
}
