/*
 * Plain data holder for one package entry of a shipment. Its labels hang off
 * _CustomerOrderShipmentDetailLabels, which starts as an empty List.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Package dimensions and weights of a customer order shipment (OrderShipmentDetail table).
    /// </summary>
    public class cls_CustomerOrderShipmentDetail
    {
        public long ID { get; set; }
        public decimal Height { get; set; }
        public decimal Length { get; set; }
        public long PackageTypeID { get; set; }
        public decimal PackageWeight { get; set; }
        public int Qty { get; set; }
        public long ReferenceID { get; set; }
        public long ReferenceTypeID { get; set; }
        public decimal TotalWeight { get; set; }
        /// <summary>
        /// Volume is stored, not worked out from Length, Width and Height, and it is the value that
        /// cls_CustomerOrder.GetTotalCubic sums. A detail whose Volume is left at 0 adds nothing to
        /// that total.
        /// </summary>
        public decimal Volume { get; set; }
        public decimal Width { get; set; }
        public long _CommodityID { get; set; }
        public List<cls_CustomerOrderShipmentDetailLabel> _CustomerOrderShipmentDetailLabels { get; set; } = new List<cls_CustomerOrderShipmentDetailLabel>();
    }
}
