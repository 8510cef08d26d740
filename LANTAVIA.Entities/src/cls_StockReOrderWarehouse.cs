/*
 * Links a stock reorder to one warehouse; the one-argument constructor sets only WarehouseID and
 * leaves ID and StockReOrderID at zero.
 */
namespace LANTAVIA.Entities
{
    public class cls_StockReOrderWarehouse
    {
        public long ID { get; set; }
        public long StockReOrderID { get; set; }
        public long WarehouseID { get; set; }

        public cls_StockReOrderWarehouse()
        {

        }
        public cls_StockReOrderWarehouse(long lWarehouseID)
        {
            WarehouseID = lWarehouseID;
        }

    }
}
