using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Purchase order linked to a creditor invoice (FMS_CreditorInvoicePurchaseOrder table).
    /// </summary>
    public class cls_FMS_CreditorInvoicePurchaseOrder
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CreditorInvoiceID { get; set; }
        public long PurchaseOrderID { get; set; }
    }
}
