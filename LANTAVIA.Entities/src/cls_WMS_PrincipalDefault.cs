using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_PrincipalDefault] table: a principal's defaults in one warehouse,
    /// for one product group or (ProductGroupID 0) for all of them.
    /// </summary>
    public class cls_WMS_PrincipalDefault
    {
        public long ID { get; set; }
        public long PrincipalID { get; set; }
        public long WarehouseID { get; set; }
        public long ProductGroupID { get; set; }
        /// <summary>The unit stock order lines are charged in when they name none.</summary>
        public long StockOrderChargingUOM { get; set; }
    }
}
