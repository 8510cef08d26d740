/*
 * Sets a minimum order rule of quantity, multiple, value and weight for a customer or customer
 * group against a product or product group, within an effective date range.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_MinSalesOrder] table.
    /// </summary>
    public class cls_WMS_MinSalesOrder
    {
        public long ID { get; set; }
        public long CustomerGroupID { get; set; }
        public long CustomerID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductID { get; set; }
        public double Quantity { get; set; }
        public double Multiple { get; set; }
        /// <summary>
        /// Value is decimal while Quantity, Multiple and Weight are double, so money sums on this
        /// field keep exact decimal rounding.
        /// </summary>
        public decimal Value { get; set; }
        public double Weight { get; set; }
        public DateTime EffectiveFrom { get; set; }
        public DateTime EffectiveTo { get; set; }
        public YesNoType Active { get; set; }
        public YesNoType _OrigActive { get; set; }
    }
}
