/// <summary>
/// Four event kinds numbered 0–3; Pickup is 0, so an unset value reads Pickup.
/// </summary>
public enum eConsignmentEventType
{
    Pickup = 0,
    Delivery = 1,
    Audit = 2,
    AdditionalPOD = 3,
}
