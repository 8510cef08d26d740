/// <summary>
/// Four stock order modes: ordering, receipt, return request and return receipt.
/// </summary>
public enum eStockOrderProcessMode
{
    StockOrder          = 1,
    StockReceipt        = 2,
    StockReturnRequest  = 3,
    StockReturnReceipt  = 4
}
