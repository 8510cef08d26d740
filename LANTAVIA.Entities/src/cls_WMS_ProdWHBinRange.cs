using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One ranked bin range for a product-warehouse record, with its own stock limits and
    /// replenishment method.
    /// </summary>
    public class cls_WMS_ProdWHBinRange
    {
        public Int64 ID { get; set; }
        public Int64 ProductWarehouseID { get; set; }
        public int Ranking { get; set; }
        public Int64 BinLocationFromID { get; set; }
        public Int64 BinLocationToID { get; set; }
        public decimal MinStockLevel { get; set; }
        public decimal MaxStockLevel { get; set; }
        public Int64 ReplenishMethodID { get; set; }

        //Used in SalesDocs that are new and still not saved into database - Used to determine if after saving the record has to be removed
        public bool _IsDeleted { get; set; }
    }
}
