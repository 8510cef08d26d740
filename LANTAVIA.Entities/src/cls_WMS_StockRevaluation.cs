/*
 * Records a cost price change for a product in a warehouse, keeping the previous and new cost, the
 * stock on hand quantity, who made the update and when, and a purchase order ID. It maps to
 * WMS_StockRevaluation with IsSync true.
 */
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("WMS_StockRevaluation", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_WMS_StockRevaluation : cls_Sync
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public double PrevCostPrice { get; set; }
        public long UpdatedBy { get; set; }
        public DateTime UpdatedDate { get; set; }
        public long WarehouseID { get; set; }
        public double SOHQty { get; set; }
        public double NewCostPrice { get; set; }
        public long PurchaseOrderID { get; set; }
        public bool _NeedsDistribution { get; set; }
        public cls_WMS_StockRevaluation()
        {

        }
    }

}
