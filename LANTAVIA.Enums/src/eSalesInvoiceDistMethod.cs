/// <summary>
/// Sales invoice distribution method, numbered one to three, with no zero member.
/// </summary>
public enum eSalesInvoiceDistMethod
{
	StockSalesAccount = 1,
	ProductType = 2,
	CustomerGroup = 3

}
