/*
 * Records one purchase order line's part of an extra charge within a cost update: the product
 * cost, its percentage share and a manual override flag.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderCostUpdateLineExtraCharge
    {
            
        public long ID { get; set; }
        public long PurchaseOrderCostUpdateID { get; set; } 
        public long PurchaseOrderLineID { get; set; } 
        public long PurchaseOrderID { get; set; } 
        public double ProductCost { get; set; } 
        public long ExtraChargeID { get; set; } 
        public YesNoType ManualOverrideFlag { get; set; } 
        public long _ProductID { get; set; } 
        public double ProductCostPerc { get; set; } 
        /// <summary>
        /// _LocalExtendedCost is decimal while ProductCost is double, so combining them needs an
        /// explicit conversion.
        /// </summary>
        public decimal _LocalExtendedCost { get; set; }
    }
}
