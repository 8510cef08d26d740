/// <summary>
/// Six stock order states numbered 1–6; the default 0 matches none of them.
/// </summary>
public enum StockOrderStatus
{
    Entered = 1,
    Receipted = 2,
    Cancelled = 3,
    PartReceived = 4,
    Exception = 5,
    OnHold = 6,
}
