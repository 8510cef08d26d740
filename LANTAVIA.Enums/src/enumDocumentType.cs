/// <summary>
/// Document kind; Unknown is zero, followed by CustomerOrder and StockOrder.
/// </summary>
public enum enumDocumentType
{
    Unknown         = 0,
    CustomerOrder   = 1,
    StockOrder      = 2
}
