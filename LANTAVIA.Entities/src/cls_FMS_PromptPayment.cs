using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Prompt (immediate) payment with its lines and distributions.
    /// </summary>
    public class cls_FMS_PromptPayment
    {
        public long ID { get; set; }
        public cls_Address Address { get; set; } = new cls_Address();
        public long AddressID { get; set; }
        /// <summary>
        /// Printed by clsPrintPromptPayment, which reads _AdjustmentTypeCode, _AdjustmentTypeDesc and
        /// Amount from each item; nothing in the code fills the list or names its item type.
        /// </summary>
        public List<object> Adjustments { get; set; } = new List<object>();
        public double Amount { get; set; }
        public long BankAccountID { get; set; }
        public long ChequeID { get; set; }
        public string CompBranch { get; set; } = "";
        public cls_FMS_PromptPaymentDist[] DistLines { get; set; } = Array.Empty<cls_FMS_PromptPaymentDist>();
        public long GLPeriodID { get; set; }
        public cls_FMS_PromptPaymentLine[] Lines { get; set; } = Array.Empty<cls_FMS_PromptPaymentLine>();
        public string Notes { get; set; } = "";
        public string PayeeName { get; set; } = "";
        public DateTime PaymentDate { get; set; }
        public long PaymentMethodID { get; set; }
        public string PaymentNo { get; set; } = "";
        public string PaymentRef { get; set; } = "";
        public long TaxID { get; set; }
        public List<cls_FMS_WithholdingTax> WithholdingTax { get; set; } = new List<cls_FMS_WithholdingTax>();
        public cls_FMS_WithholdingTaxForm WithholdingTaxForm { get; set; } = new cls_FMS_WithholdingTaxForm();
        public YesNoType _IsWithholdingTax { get; set; }
    }
}
