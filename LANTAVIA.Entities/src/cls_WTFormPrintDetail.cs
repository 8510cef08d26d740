/*
 * Gathers what one withholding tax form carries: both parties' names, tax IDs and addresses, the
 * form number, payer type, totals and the tax lines in WTLines.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Header values printed on a withholding tax form, with its tax lines.
    /// </summary>
    public class cls_WTFormPrintDetail
    {
        /// <summary>
        /// Both addresses start as new cls_Address objects, so they are not null unless a caller
        /// assigns null.
        /// </summary>
        public cls_Address WithholderAddress { get; set; } = new cls_Address();
        public cls_Address WithheldAddress { get; set; } = new cls_Address();
        public string FormNo { get; set; } = "";
        public string WithholderName { get; set; } = "";
        public string WithholderTaxID { get; set; } = "";
        public string WithheldName { get; set; } = "";
        public eWTWithheldType WithheldType { get; set; }
        public string WithheldTaxID { get; set; } = "";
        public ePNDForm PNDForm { get; set; }
        /// <summary>
        /// The two totals are plain properties and are not worked out from WTLines in this class,
        /// so whoever fills the form must set them.
        /// </summary>
        public decimal TotalPaymentAmt { get; set; }
        public decimal TotalTaxAmt { get; set; }
        public eWTPayerType PayerType { get; set; }
        /// <summary>
        /// Free text held next to PayerType; eWTPayerType has an Other member, also named Others.
        /// </summary>
        public string PayerTypeOtherDesc { get; set; } = "";
        public List<cls_FMS_WithholdingTax> WTLines { get; set; } = new List<cls_FMS_WithholdingTax>();
        public DateTime DatePaid { get; set; }
    }
}
