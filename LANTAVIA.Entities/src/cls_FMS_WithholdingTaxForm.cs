using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Withholding tax form of a payment or receipt.
    /// </summary>
    public class cls_FMS_WithholdingTaxForm
    {
        public long ID { get; set; }
        public string CompBranch { get; set; } = "";
        public long PNDTypeID { get; set; }
        public long TaxID { get; set; }
        public string WTFormNumber { get; set; } = "";
    }
}
