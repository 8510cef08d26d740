/// <summary>
/// Delivery is 1 and Pickup is 2; a zero value has no name.
/// </summary>
public enum eGMCancelType
{
    Delivery = 1,
    Pickup = 2,
}
