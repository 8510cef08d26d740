/*
 * Holds one FCM line's amounts and consignment number; nothing enforces gross equal to net plus
 * tax.
 */
namespace LANTAVIA.Entities
{
    public class cls_FCM_Detail
    {
        public decimal NetAmount { get; set; }
        public decimal TaxAmount { get; set; }
        public decimal GrossAmount { get; set; }
        public long _InvoiceID { get; set; }
        public string ConsignmentNo { get; set; } = "";
    }
}
