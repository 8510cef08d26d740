using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Manifest linked to a creditor invoice (FMS_CreditorInvoiceManifest table).
    /// </summary>
    public class cls_FMS_CreditorInvoiceManifest
    {
        public long ID { get; set; }
        public decimal Amount { get; set; }
        public long CreditorInvoiceID { get; set; }
        public long ManifestID { get; set; }
    }
}
