/// <summary>
/// Entered = 0 is the default status.
/// </summary>
public enum ePaymentStatus
{
    Entered = 0,
    Corrected = 1,
    Correcting = 2,
    // Members the callers use that the list above did not hold.
    Current = 3
}
