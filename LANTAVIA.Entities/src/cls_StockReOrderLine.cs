/*
 * Holds one product line of a stock reorder: the order quantity, cost, supplier, units of measure
 * and warehouse. Beside these sit stock figures such as on hand, in transit, committed, on order,
 * min and max levels, and source quantities.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_StockReOrderLine
    {
        public long ID { get; set; }
        public long StockReOrderID { get; set; }
        public long ProductID { get; set; }
        public long ProductUOMID { get; set; }
        /// <summary>
        /// OrderQty and CostPrice are decimal while the stock figures are double, so any arithmetic
        /// across them needs an explicit cast.
        /// </summary>
        public decimal OrderQty { get; set; }
        public long SupplierID { get; set; }
        public decimal CostPrice { get; set; }
        public long PurchaseUOMID { get; set; }
        public long WarehouseID { get; set; }
        public YesNoType ManuallyAddedLine { get; set; }
        public long StorageUOMID { get; set; }
        public double SOHQty { get; set; }
        public double InTransitQty { get; set; }
        public double CommittedQty { get; set; }
        public double OnOrderQty { get; set; }
        public double MinStockLevel { get; set; }
        public double MaxStockLevel { get; set; }
        public double CalcReorder { get; set; }
        public double StorageConversion { get; set; }
        public double StorageQty { get; set; }
        public double SourceSOHQty { get; set; }
        public double SourceAvailQty { get; set; }
        public double OrdersOnTheWay { get; set; }
        public double WIPQty { get; set; }
        public cls_StockReOrderLine()
        {

        }
    }
}
