/// <summary>
/// Stock order kind: StockOrder is one and SundryOrder is two.
/// </summary>
public enum eStockOrderType
{
	StockOrder = 1,
	SundryOrder = 2
}
