public enum enumResult
{
    /// <summary>
    /// The numbers have gaps, with 7 and 8 unused, and Unreachable is 99.
    /// </summary>
    Unknown                 = 0,
    DateConfirmed           = 1,
    ExpectingReturnCall     = 2,
    MessageLeft             = 3,
    CallAgainToday          = 4,
    CallAgainTomorrow       = 5,
    CallAgainNextWeek       = 6,
    DoNotDeliver            = 9,
    DetailsSentByEmail      = 10,
    DetailsSentBySMS        = 11,
    Unreachable             = 99,
    // Names the callers use for the members above.
    Email_Sent = DetailsSentByEmail,
    // Members the callers use that the list above did not hold.
    Complete = 100, Pending = 101, Invalid = 102
}
