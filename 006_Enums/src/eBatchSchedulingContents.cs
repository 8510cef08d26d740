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
}
