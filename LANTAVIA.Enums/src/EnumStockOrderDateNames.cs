/// <summary>
/// Four date names numbered 1–4; the default 0 matches none of them.
/// </summary>
public enum EnumStockOrderDateNames
{
    DateWanted = 1,
    ETADate = 2,
    ReceiptDate = 3,
    OrderDate = 4
}
