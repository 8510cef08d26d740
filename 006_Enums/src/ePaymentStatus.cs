/// <summary>
/// Entered = 0 is the default status.
/// </summary>
public enum ePaymentStatus
{
    Entered = 0,
    Corrected = 1,
    Correcting = 2,
}
