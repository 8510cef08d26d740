/*
 * Records one extra charge amount on a cost update, tied to a creditor invoice, an extra charge
 * key and an apportion method key.
 */
namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderCostUpdateExtraCharges
    {
        public long ID { get; set; }
        public long PurchaseOrderCostUpdateID { get; set; } 
        public long CreditorInvoiceID { get; set; } 
        public long ExtraChargeID { get; set; } 
        public double ChargeAmount { get; set; } 
        public long ApportionMethodID { get; set; } 
    }
}
