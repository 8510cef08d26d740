/// <summary>
/// Six request states numbered 1–6, with Cancelled last; 0 has no name.
/// </summary>
public enum ePickupRequestStatus
{
    Entered = 1,
    Acknowledged = 2,
    Collected = 3,
    Delivered = 4,
    Futile = 5,
    Cancelled = 6,
}
