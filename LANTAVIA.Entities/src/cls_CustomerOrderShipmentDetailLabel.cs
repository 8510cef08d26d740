/*
 * Plain data holder for one label. Its back reference starts as a new, empty
 * cls_CustomerOrderShipmentDetail rather than null, so it is linked to no real detail until it is
 * set.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Barcode label of one shipment detail item.
    /// </summary>
    public class cls_CustomerOrderShipmentDetailLabel
    {
        public long ID { get; set; }
        public string Barcode { get; set; } = "";
        public enumConsignmentBarcodeFormat BarcodeFormatEnum { get; set; }
        public int ItemNo { get; set; }
        public cls_CustomerOrderShipmentDetail _CustomerOrderShipmentDetail { get; set; } = new cls_CustomerOrderShipmentDetail();
    }
}
