/// <summary>
/// Order is 1 and Despatch is 2; the default 0 has no name.
/// </summary>
public enum eCustomerOrderProcessMode
{
    Order = 1,
    Despatch = 2,
}
