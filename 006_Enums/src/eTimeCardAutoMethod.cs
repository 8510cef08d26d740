public enum eTimeCardAutoMethod
{
    /// <summary>
    /// Undefined 0 covers unset values.
    /// </summary>
    Undefined               = 0,
    StandardRate            = 1,
    BatchCompletionTimes    = 2
}
