/// <summary>
/// Cancelled is -1 and the others are 1–3; the default 0 has no name.
/// </summary>
public enum ePromptPaymentStatus
{
    Entered = 1,
    Corrected = 2,
    Correcting = 3,
    Cancelled = -1,
}
