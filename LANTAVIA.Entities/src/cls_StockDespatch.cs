/*
 * Carries the header of a stock despatch: its number, despatch, shipping and ETD dates, the
 * principal, customer and receiver, a delivery address, the warehouse, the status and the customer
 * order it links to. Every string starts as an empty string and ReceiverAddress starts as a new
 * cls_Address, so a new instance has no null members. Unset dates stay at DateTime.MinValue and
 * unset IDs stay at zero.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_StockDespatch 
    {
        public long ID { get; set; }
        public string StockDespatchNo { get; set; } = "";
        public DateTime StockDespatchDate { get; set; }
        public DateTime ShippingDate { get; set; }
        public DateTime ETD { get; set; }
        public long PrincipalID { get; set; }
        public long CustomerID { get; set; }
        public string _ReceiverCode { get; set; } = "";
        public long ReceiverID { get; set; }
        public string ReceiverName { get; set; } = "";
        public string ReceiverContactName { get; set; } = "";
        public string ReceiverTelephoneNo { get; set; } = "";
        public long DeliveryAddressID { get; set; }
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
        public int ReceiverManAddress { get; set; }
        public string Reference { get; set; } = "";
        public string Notes { get; set; } = "";
        public long WarehouseID { get; set; }
        public long StatusID { get; set; }
        public long CustomerOrderID { get; set; }
        public long UserID { get; set; }
        public DateTime CreatedDateTime { get; set; }
    }
}
