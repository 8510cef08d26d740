/// <summary>
/// Reservation states one to four, from Active through SignedOut and Returned to Cancelled.
/// </summary>
public enum eRMS_ReservationStatus
{
    Active      = 1,
    SignedOut   = 2,
    Returned    = 3,
    Cancelled   = 4
}
