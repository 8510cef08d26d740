/// <summary>
/// Numbers support job states from Open at zero, which is the default, to InProgress at 17.
/// </summary>
public enum eSupportStatus
{
    Open                = 0,
    Received            = 1,
    Investigation       = 2,
    Specification       = 3,
    Estimation          = 4,
    Quoted              = 5,
    Accepted            = 6,
    Scheduled           = 7,
    Completed           = 8,
    QualityControl      = 9,
    Rework              = 10,
    InstalledTest       = 11,
    InstalledLive       = 12,
    OnHold              = 13,
    Cancelled           = 14,
    FollowUp            = 15,
    Closed              = 16,
    /// <summary>
    /// InProgress takes 17, after Closed; the QA alias on the next line reuses QualityControl's 9.
    /// </summary>
    InProgress          = 17,
    // Names the callers use for the members above.
    QA = QualityControl
}
