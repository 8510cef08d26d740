using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Settings of a sync run.
    /// </summary>
    public class cls_SyncSetup
    {
        /// <summary>The warehouses to seed, as rows of the WMS_Warehouse columns (clsWarehouse.InsertWarehouseWithGUID).</summary>
        public System.Data.DataSet Warehouses { get; set; } = new System.Data.DataSet();
    }
}
