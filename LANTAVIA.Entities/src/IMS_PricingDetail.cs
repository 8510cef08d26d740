/*
 * Holds the inputs for one pricing lookup as plain properties with no behaviour: long keys for
 * customer, product, groups, warehouse, delivery terms and receiver, plus a pricing date, a
 * quantity and a unit-of-measure description.
 */
namespace LANTAVIA.Entities
{
    public class IMS_PricingDetail
    {
        public long CustomerID { get; set; }
        public long CustomerGroupID { get; set; }
        public long AltCustomerGroupID { get; set; }
        public long ParentID { get; set; }
        public long ProductID { get; set; }
        public long UnitOfMeasureID { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null, so it can be read before anything sets it.
        /// </summary>
        public string _UnitOfMeasureDesc { get; set; } = "";
        /// <summary>
        /// Left unset, this date and DebtorFixedPricingDate read as DateTime.MinValue.
        /// </summary>
        public DateTime PricingDate { get; set; }
        public decimal Qty { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductStyleID { get; set; }
        public long DebtorPricingGroupID { get; set; }
        public DateTime DebtorFixedPricingDate { get; set; }
        public long PickupDeliveryAreaID { get; set; }
        public long WarehouseID { get; set; }
        public long IncotermsID { get; set; }
        public long PackageTypeID { get; set; }
        public long ReceiverID { get; set; }
    }
}
