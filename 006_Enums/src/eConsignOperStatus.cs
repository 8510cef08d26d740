/// <summary>
/// The negative values Pending, Exception and Cancelled sit below Entered = 0, so a "&gt;= 0" test
/// leaves them out. After 15 the numbering jumps to 20 and then 30 to 32, so it is not contiguous.
/// </summary>
public enum eConsignOperStatus
{
    Pending = -3,
    Exception = -2,
    Cancelled = -1,
    Entered = 0,
    Scheduled = 1,
    Confirmed = 2,
    Manifested = 3,
    Arrived = 4,
    Delivered = 5,
    POD = 6,
    NoPOD = 7,
    AccountingOnly = 8,
    StuckUp = 9,
    OnHold = 10,
    ContainersRequired = 11,
    ContainersSupplied = 12,
    ContainerReturnRequired = 13,
    UnableToPickUp = 14,
    UnableToDeliver = 15,
    Runsheet = 20,
    WebDraft = 30,
    WithOnforwarder = 31,
    InProgress = 32,
    // Names the callers use for the members above.
    Booked = Entered, Deleted = Cancelled, OnForward = WithOnforwarder, OnBoard = Manifested,
    InComplete = Pending,
    // Names the callers use for the members above.
    WEB_DRAFT = WebDraft
}
