/*
 * Links one package on a pallet load to a sales order line; PalletLoadID points back to the
 * cls_WMS_PalletLoad that lists it.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_PalletLoadLine] table.
    /// </summary>
    public class cls_WMS_PalletLoadLine
    {
        public long ID { get; set; }
        public long PalletLoadID { get; set; }
        public long PackageID { get; set; }
        public long SalesOrderLineID { get; set; }
        public long _SalesOrderID { get; set; }
        public string _PalletNo { get; set; } = "";
    }
}
