/*
 * Holds a planned quantity for one stock order line at one bin location.
 */
namespace LANTAVIA.Entities
{
    public class cls_StockOrderPrePlanning
    {
        public long ID { get; set; }
        public long StockOrderLineID { get; set; }
        public long BinLocationID { get; set; }
        public double Qty { get; set; }
    }
}
