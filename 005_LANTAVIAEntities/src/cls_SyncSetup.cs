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
        public List<cls_StockReOrderWarehouse> Warehouses { get; set; } = new List<cls_StockReOrderWarehouse>();
    }
}
