/// <summary>
/// Values 2, 3, 8 and 9 are unused, so casts of those numbers are not named members.
/// </summary>
public enum eBatchSchedulingContents
{
    Undefined = 0,
    MasterBatchLevel = 1,
    MoveUplannedBatchCards = 4,
    MoveExistingPlans = 5,
    MoveWholeBatchCards = 6,
    MoveAllRelatedBatchCards = 7,
    ConfirmRealSchedule = 10,
    // Names the callers use for the members above.
    NotSet = Undefined, eMasterBatchAll = MasterBatchLevel,
    // Members the callers use that the list above did not hold.
    FirstShiftOnly = 11, CompletionSchedulesOnly = 12, NoWrite = 13, SingleWCOnly = 14,
    SingleShiftOnly = 15, BATCH_CARDS_AND_PROCESSES = 16, BatchSchedule = 17
}
