/*
 * Holds one customer's own code and description for a product, linking CustomerID to ProductID,
 * with active and show-on-web flags held as YesNoType. The strings start empty, not null, so
 * readers need no null check.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_CustomerProduct] table.
    /// </summary>
    public class cls_WMS_CustomerProduct
    {
        public long ID { get; set; }
        public string ProductCode { get; set; } = "";
        public string ProductDescription { get; set; } = "";
        public long ProductID { get; set; }
        public long CustomerID { get; set; }
        public string Comments { get; set; } = "";
        public YesNoType Active { get; set; }
        public DateTime LastUpdated { get; set; }
        public int MinTrolleyLevel { get; set; }
        public YesNoType ShowOnWebFlag { get; set; }
    }
}
