/// <summary>
/// Three states numbered 0–2; Entered is 0 and therefore the default value.
/// </summary>
public enum eCreditorPaymentStatus
{
    Entered = 0,
    Corrected = 1,
    Correcting = 2,
}
