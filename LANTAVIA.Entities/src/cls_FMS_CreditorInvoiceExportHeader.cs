using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor invoice export run.
    /// </summary>
    public class cls_FMS_CreditorInvoiceExportHeader
    {
        public string Export_Number { get; set; } = "";
        public int Invoice_Type { get; set; }
    }
}
