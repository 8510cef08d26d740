/*
 * Assigns a bin location as a pick face for one product-warehouse record, with minimum and maximum
 * quantities.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for prod whpick face.
    /// </summary>
    public class cls_WMS_ProdWHPickFace
    {
        public long ID { get; set; }
        public long ProductWarehouseID { get; set; }
        public long BinLocationID { get; set; }
        public double MinQuantity { get; set; }
        public double MaxQuantity { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public YesNoType Active { get; set; }
        /// <summary>
        /// Starts as a new, empty cls_WMS_ProdWH rather than null, so it need not match
        /// ProductWarehouseID until a caller fills it.
        /// </summary>
        public cls_WMS_ProdWH _ProductWarehouse { get; set; } = new cls_WMS_ProdWH();
    }
}
