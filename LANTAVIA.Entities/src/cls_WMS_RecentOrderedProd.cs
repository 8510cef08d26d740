using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_RecentOrderedProd] table.
    /// </summary>
    public class cls_WMS_RecentOrderedProd
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long WarehouseID { get; set; }
    }
}
