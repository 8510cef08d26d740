public enum eTimeCardAutoMethod
{
    /// <summary>
    /// Undefined 0 covers unset values.
    /// </summary>
    Undefined               = 0,
    StandardRate            = 1,
    BatchCompletionTimes    = 2,
    // Names the callers use for the members above.
    NotSet = Undefined, Standardised = StandardRate,
    // Members the callers use that the list above did not hold.
    Realistic = 3
}
