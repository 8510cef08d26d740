/*
 * Carries a request-to-order header and its lines as plain data, with no behaviour beyond
 * defaults. The header holds keys for supplier, request type, warehouse, principal, user and
 * product filters. Each line links back through RequestToOrderID and to a purchase request line
 * through PurchaseRequestLineID.
 */
using LANTAVIA;
using LANTAVIA.Entities;
using System;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseRequestToOrder
    {
        public long ID { get; set; }
        public string RequestToOrderNo { get; set; } = "";
        public long SupplierID { get; set; }
        public long RequestTypeID { get; set; }
        public long WarehouseID { get; set; }
        public long PrincipalID { get; set; }
        public long UserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long ProductID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductTypeID { get; set; }
        public long ReportGroupID { get; set; }
        /// <summary>
        /// This is a public field, not a property. The constructor sets it to an empty array, so a
        /// new header has zero lines rather than null.
        /// </summary>
        public cls_PurchaseRequestToOrderLine[] RequestToOrderLines;
        public cls_PurchaseRequestToOrder()
        {
            RequestToOrderLines = new cls_PurchaseRequestToOrderLine[] { };
        }
    }

    public class cls_PurchaseRequestToOrderLine
    {
        public long ID { get; set; }
        public long RequestToOrderID { get; set; }
        public long PurchaseRequestLineID { get; set; }
        public long SupplierID { get; set; }
        public long PurchaseUOMID { get; set; }
        /// <summary>
        /// CostPrice is decimal while the purchase order classes hold costs as double, so moving a
        /// value between them needs an explicit cast.
        /// </summary>
        public decimal CostPrice { get; set; }
    }
}
