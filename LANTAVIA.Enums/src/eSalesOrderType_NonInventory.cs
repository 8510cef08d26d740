/// <summary>
/// Whether order lines are inventory, non-inventory, or inventory on the first line only.
/// </summary>
public enum eSalesOrderType_NonInventory
{
	Inventory				= 1,
	NonInventory			= 2,
	InventoryFirstLineOnly	= 3
}
