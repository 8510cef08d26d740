/// <summary>
/// Service is 1 and Sales is 2; a default 0 has no name.
/// </summary>
public enum eCustomerOrderDispMode
{
    Service = 1,
    Sales = 2,
}
