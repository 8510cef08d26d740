/// <summary>
/// Five groups numbered 0–4; None is 0 and therefore the default value.
/// </summary>
public enum eEventTypeGroup
{
    None = 0,
    Consignment = 1,
    CustomerOrder = 2,
    StockOrder = 3,
    Putaway = 4,
}
