using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Summed weight and volume of the shipment details of an order.
    /// </summary>
    public class cls_CustomerOrderShipmentTotals
    {
        public decimal PackageWeight { get; set; }
        public decimal TotalVolume { get; set; }
        public decimal TotalWeight { get; set; }
    }
}
