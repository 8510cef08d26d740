/*
 * Pairs a creditor payment with its withholding tax entries and form; both start as new empty
 * objects, so a fresh instance can be read without null checks on them.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor payment.
    /// </summary>
    public class cls_FMS_CreditorPaymentsHeader
    {
        public long ID { get; set; }
        public long CreditorID { get; set; }
        public DateTime PaymentDate { get; set; }
        public string PaymentNo { get; set; } = "";
        public List<cls_FMS_WithholdingTax> WithholdingTax { get; set; } = new List<cls_FMS_WithholdingTax>();
        public cls_FMS_WithholdingTaxForm WithholdingTaxForm { get; set; } = new cls_FMS_WithholdingTaxForm();
    }
}
